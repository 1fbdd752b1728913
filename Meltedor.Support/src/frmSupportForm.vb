Imports System.Net.Mail
Imports System.Web.Script.Serialization
Imports Sagede.OfficeLine.Engine

''' <summary>
''' Collects a support case (error report or general request) from the user, validates the required
''' fields and sends it as an HTML e-mail with optional file attachments. On load, Init uses Mode
''' and momentaneSchnittstellenVersion to choose a version panel, fill it, and query a remote web
''' service that may flag the interface version as outdated and show a download link. Pressing the
''' report button runs pruefePflichfelder, then VorbereitungMail, which collects the attachment
''' paths of the active case type, builds the body through createHTML and CheckRadioButton, and
''' hands everything to EmailSenden. The two radio buttons switch between the error and request
''' groups, and each group keeps its own attachment combo box of up to ten paths. Version and
''' account data come from the shared _mandant object and its PropertyManager.
''' </summary>
Public Class frmSupportForm

    ''' <summary>
    ''' Dotted version string, for example "5.2.13", which must be assigned before the form loads
    ''' because Init reads it; aktuelleVersionSchnittstelle later overwrites it with the dots
    ''' removed.
    ''' </summary>
    Public momentaneSchnittstellenVersion As String
    ''' <summary>
    ''' 1 and 2 select the version panel, the product code for the version check and the mail
    ''' subject; any other value leaves both version panels as designed and the version table empty.
    ''' </summary>
    Public Mode As Integer

    'Buttonbereich
    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sends only when every required field is filled; otherwise the empty fields are already
    ''' coloured by the check, and the form stays open.
    ''' </summary>
    Private Sub cmdMelden_Click(sender As Object, e As EventArgs) Handles cmdMelden.Click
        If pruefePflichfelder() = False Then
            MsgBox("Bitte beachten Sie dass alle Pflichfelder gefüllt sein müssen!", vbInformation, "Pflichtfelder")
        Else
            VorbereitungMail()
        End If
    End Sub
    'Pflichfeldbereich
    Function pruefePflichfelder()
            Dim bPflichtfeldLeer As Boolean = False
        If txtFirma.Text = "" Then
            txtFirma.BackColor = Color.LightCoral
            bPflichtfeldLeer = True
        End If
        If txtName.Text = "" Then
            txtName.BackColor = Color.LightCoral
            bPflichtfeldLeer = True
        End If
        If txtRufnummer.Text = "" Then
            txtRufnummer.BackColor = Color.LightCoral
            bPflichtfeldLeer = True
        End If
        If txtMail.Text = "" Then
            txtMail.BackColor = Color.LightCoral
            bPflichtfeldLeer = True
        End If
        If radAnfrage.Checked Then
            If txtAUser.Text = "" Then
                txtAUser.BackColor = Color.LightCoral
                bPflichtfeldLeer = True
            End If
        End If
        If radFehler.Checked Then
            If txtFAktion.Text = "" Then
                txtFAktion.BackColor = Color.LightCoral
                bPflichtfeldLeer = True
            End If
            If txtFWann.Text = "" Then
                txtFWann.BackColor = Color.LightCoral
                bPflichtfeldLeer = True
            End If
            If txtFUser.Text = "" Then
                txtFUser.BackColor = Color.LightCoral
                bPflichtfeldLeer = True
            End If
        End If
            ' True means all required fields for the current case type are filled.
            If bPflichtfeldLeer Then
                Return False
            Else
                Return True
            End If
    End Function

    Private Sub frmSupportForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Init()
    End Sub

    ''' <summary>
    ''' Sets up the form for an error report, fills the version panel chosen by Mode and runs the
    ''' version check.
    ''' </summary>
    Sub Init()
        ' First three characters of the interface version, for example "5.2" from "5.2.13", shown
        ' as the second product's version.
        Dim SchnittstellenVersion As String = Strings.Left(momentaneSchnittstellenVersion, 3)

        radFehler.Checked = True
        radAnfrage.Checked = False

        grpAnfrage.Visible = False
        grpAnfrageDetails.Visible = False
        grpFehlerbeschreibung.Visible = True
        grpFehlerDetails.Visible = True
        lblNeusteVersion.Visible = False
        lblZumDownload.Visible = False
        linklblDownload.Visible = False
        linklblDownload.Text = "www.supportvendor.example/service/downloads/"

        If Me.Mode = 1 Then
            grpShopwareVersionen.Visible = True
            grpITscopeVersionen.Visible = False
            lblSVersion1.Text = "Shopware:"
            lblSVersion2.Text = "OfficeLine:"
            lblSVersion3.Text = "Schnittstelle:"
            ' When no credentials are stored, GetShopwareVersion returns the Boolean False, and
            ' that value becomes the label text.
            lblSNr1.Text = GetShopwareVersion()
            lblSNr2.Text = SchnittstellenVersion
            ' Assigned before aktuelleVersionSchnittstelle runs, so the label keeps the dotted
            ' form although that call strips the dots from the field.
            lblSNr3.Text = momentaneSchnittstellenVersion
            ' False means the web service reported a version other than the current one. The
            ' number is then shown in red and the download hint is made visible.
            If aktuelleVersionSchnittstelle() = False Then
                lblSNr3.ForeColor = Color.Red
                lblNeusteVersion.Visible = True
                lblZumDownload.Visible = True
                linklblDownload.Visible = True
            End If
        ElseIf Me.Mode = 2 Then
            grpShopwareVersionen.Visible = False
            grpITscopeVersionen.Visible = True
            lblITVersion1.Text = "OfficeLine:"
            lblITVersion2.Text = "Schnittstelle:"
            lblITNr1.Text = SchnittstellenVersion
            lblITNr2.Text = momentaneSchnittstellenVersion
            If aktuelleVersionSchnittstelle() = False Then
                lblITNr2.ForeColor = Color.Red
                lblNeusteVersion.Visible = True
                lblZumDownload.Visible = True
                linklblDownload.Visible = True
            End If
        Else
        End If

        ' Prefilling both user fields with the logged-in user's name lets them pass the
        ' required-field check unless the user clears them.
        txtAUser.Text = MeltedorSupport._mandant.Benutzer.Name
        txtFUser.Text = MeltedorSupport._mandant.Benutzer.Name
    End Sub

    Private Sub linklblDownload_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles linklblDownload.LinkClicked
        linklblDownload.LinkVisited = True
        System.Diagnostics.Process.Start("https://www.supportvendor.example/service/downloads/")
    End Sub

    ''' <summary>
    ''' Asks a web service whether the interface version is current. Despite its declared String
    ''' return type, it returns a Boolean that Init compares with False. It has the side effect of
    ''' removing the dots from momentaneSchnittstellenVersion, so calling it a second time sends a
    ''' different version string.
    ''' </summary>
    Function aktuelleVersionSchnittstelle() As String
        Dim status As Boolean
        Dim webClient As New System.Net.WebClient
        Dim sVersionsUrl As String
        Dim result As String = Nothing
        Dim bytes() As Byte

        Dim enc As System.Text.Encoding
        enc = System.Text.Encoding.Default

        ' Upper bound for the query: the next major/minor step times 100. For "5.2.13", Left gives
        ' "5.2", dropping the dot gives 52, then (52 + 1) * 100 = 5300.
        Dim VersionHoch As String = (Convert.ToInt16(Replace(Strings.Left(momentaneSchnittstellenVersion, 3), ".", "")) + 1) * 100

        ' "5.2.13" becomes "5213" for the Version parameter of the URL.
        momentaneSchnittstellenVersion = Replace(momentaneSchnittstellenVersion, ".", "")

        Dim anwendung As String
        ' The product code in the URL depends on Mode; for any other Mode value no code is
        ' assigned.
        If Mode = 1 Then
            anwendung = "OLTS"
        ElseIf Mode = 2 Then
            anwendung = "ITS"
        End If

        sVersionsUrl = "http://versioncheck.example/Webservice.svc/Mode=1/Anwendung=" + anwendung + "/Version=" + momentaneSchnittstellenVersion + "/VersionBis=" + VersionHoch + ""

        Try
            result = webClient.DownloadString(sVersionsUrl)
        Catch ex As System.Net.WebException
            ' Without an answer the version is not marked as outdated.
            Return True
        End Try
        ' DownloadString decodes with WebClient's default encoding, which is Encoding.Default.
        ' Turning the text back into those bytes and decoding them as UTF-8 reads the response as
        ' UTF-8.
        bytes = enc.GetBytes(result)
        result = New System.Text.UTF8Encoding().GetString(bytes)

        ' Only the exact JSON string "0", quotes included, counts as current; any other reply
        ' marks the version as outdated.
        If result = """0""" Then
            status = True
        Else
            status = False
        End If

        Return status
    End Function

    ''' <summary>
    ''' Each Leave handler gives immediate feedback for one required field: red while it is empty,
    ''' white once it has text.
    ''' </summary>
    Private Sub txtFirma_Leave(sender As Object, e As EventArgs) Handles txtFirma.Leave
        If txtFirma.Text = "" Then
            txtFirma.BackColor = Color.LightCoral
        Else
            txtFirma.BackColor = Color.White
        End If
    End Sub
    Private Sub txtName_Leave(sender As Object, e As EventArgs) Handles txtName.Leave
        If txtName.Text = "" Then
            txtName.BackColor = Color.LightCoral
        Else
            txtName.BackColor = Color.White
        End If
    End Sub

    Private Sub txtRufnummer_Leave(sender As Object, e As EventArgs) Handles txtRufnummer.Leave
        If txtRufnummer.Text = "" Then
            txtRufnummer.BackColor = Color.LightCoral
        Else
            txtRufnummer.BackColor = Color.White
        End If
    End Sub
    Private Sub txtMail_Leave(sender As Object, e As EventArgs) Handles txtMail.Leave
        If txtMail.Text = "" Then
            txtMail.BackColor = Color.LightCoral
        Else
            txtMail.BackColor = Color.White
        End If
    End Sub
    Private Sub txtAUser_Leave(sender As Object, e As EventArgs) Handles txtAUser.Leave
        If txtAUser.Text = "" Then
            txtAUser.BackColor = Color.LightCoral
        Else
            txtAUser.BackColor = Color.White
        End If
    End Sub
    Private Sub txtFAktion_Leave(sender As Object, e As EventArgs) Handles txtFAktion.Leave
        If txtFAktion.Text = "" Then
            txtFAktion.BackColor = Color.LightCoral
        Else
            txtFAktion.BackColor = Color.White
        End If
    End Sub
    Private Sub txtFWann_Leave(sender As Object, e As EventArgs) Handles txtFWann.Leave
        If txtFWann.Text = "" Then
            txtFWann.BackColor = Color.LightCoral
        Else
            txtFWann.BackColor = Color.White
        End If
    End Sub
    Private Sub txtFUser_Leave(sender As Object, e As EventArgs) Handles txtFUser.Leave
        If txtFUser.Text = "" Then
            txtFUser.BackColor = Color.LightCoral
        Else
            txtFUser.BackColor = Color.White
        End If
    End Sub

    ''' <summary>
    ''' The Click handlers keep the two radio buttons mutually exclusive by hand and show the groups
    ''' of the chosen case type. Init starts the form in error mode, matching the first branch here.
    ''' </summary>
    Private Sub radFehler_Click(sender As Object, e As EventArgs) Handles radFehler.Click
        If radFehler.Checked Then
            radAnfrage.Checked = False
            grpAnfrageDetails.Visible = False
            grpAnfrage.Visible = False
            grpFehlerDetails.Visible = True
            grpFehlerbeschreibung.Visible = True

        ElseIf radFehler.Checked = False Then
            radAnfrage.Checked = True
            grpAnfrageDetails.Visible = True
            grpAnfrage.Visible = True
            grpFehlerDetails.Visible = False
            grpFehlerbeschreibung.Visible = False
        End If

    End Sub
    ''' <summary>
    ''' Mirror of radFehler_Click with the roles swapped.
    ''' </summary>
    Private Sub radAnfrage_Click(sender As Object, e As EventArgs) Handles radAnfrage.Click
        If radAnfrage.Checked Then
            radFehler.Checked = False
            grpAnfrageDetails.Visible = True
            grpAnfrage.Visible = True
            grpFehlerDetails.Visible = False
            grpFehlerbeschreibung.Visible = False
        ElseIf radAnfrage.Checked = False Then
            radFehler.Checked = True
            grpAnfrageDetails.Visible = False
            grpAnfrage.Visible = False
            grpFehlerDetails.Visible = True
            grpFehlerbeschreibung.Visible = True
        End If
    End Sub

    Private Sub cmdFAnhaenge_Click(sender As Object, e As EventArgs) Handles cmdFAnhaenge.Click
        'Logik für Fehlerbeschreibung
        FehlerFileDialog()
    End Sub
    Private Sub cmdAAnhaenge_Click(sender As Object, e As EventArgs) Handles cmdAAnhaenge.Click
        'Logik für Anfrage
        AnfrageFileDialog()
    End Sub

    ''' <summary>
    ''' Adds the chosen files to the error attachment list. The limit of ten is checked per file, so
    ''' picking twelve files into an empty list adds ten and shows the limit message twice. A path
    ''' already in the list is skipped with a message; the comparison is an exact string match, so a
    ''' path that differs only in letter case is added again.
    ''' </summary>
    Sub FehlerFileDialog()
        Dim fd As OpenFileDialog = New OpenFileDialog()
        Dim Counter As Integer
        Dim Counter2 As Integer
        fd.Multiselect = True
        If fd.ShowDialog() = DialogResult.OK Then
            For Counter = 0 To fd.FileNames.Count - 1
                Dim exists As Boolean = False
                If cboFAnhaenge.Items.Count < 10 Then
                    If cboFAnhaenge.Items.Count > 0 Then
                        For Counter2 = 0 To cboFAnhaenge.Items.Count - 1
                            If fd.FileNames(Counter) = cboFAnhaenge.Items(Counter2).ToString Then
                                exists = True
                            End If
                        Next
                        If exists = False Then
                            cboFAnhaenge.Items.Add(fd.FileNames(Counter))
                        Else
                            MsgBox("Diese Datei wurde bereits angehängt.", vbInformation, "Anhang hinzufügen")
                        End If
                    Else
                        cboFAnhaenge.Items.Add(fd.FileNames(Counter))
                    End If
                Else
                    MsgBox("Es können nicht mehr als 10 Anhänge hinzugefügt werden!", vbInformation, "Anhänge hinzufügen")
                End If
            Next
        End If
        ' Count is compared with Nothing, which is 0 for an Integer, so this selects the last
        ' entry whenever the list is not empty.
        If cboFAnhaenge.Items.Count <> Nothing Then
            cboFAnhaenge.SelectedItem = cboFAnhaenge.Items(cboFAnhaenge.Items.Count - 1)
        End If
    End Sub
    ''' <summary>
    ''' Same logic as FehlerFileDialog for the request attachment list, with the same limit of ten
    ''' paths that VorbereitungMail's ten-slot array relies on.
    ''' </summary>
    Sub AnfrageFileDialog()
        Dim fd As OpenFileDialog = New OpenFileDialog()
        Dim Counter As Integer
        Dim Counter2 As Integer
        fd.Multiselect = True
        If fd.ShowDialog() = DialogResult.OK Then
            For Counter = 0 To fd.FileNames.Count - 1
                Dim exists As Boolean = False
                If cboAAnhaenge.Items.Count < 10 Then
                    If cboAAnhaenge.Items.Count > 0 Then
                        For Counter2 = 0 To cboAAnhaenge.Items.Count - 1
                            If fd.FileNames(Counter) = cboAAnhaenge.Items(Counter2).ToString Then
                                exists = True
                            End If
                        Next
                        If exists = False Then
                            cboAAnhaenge.Items.Add(fd.FileNames(Counter))
                        Else
                            MsgBox("Diese Datei wurde bereits angehängt.", vbInformation, "Anhang hinzufügen")
                        End If
                    Else
                        cboAAnhaenge.Items.Add(fd.FileNames(Counter))
                    End If
                Else
                    MsgBox("Es können nicht mehr als 10 Anhänge hinzugefügt werden!", vbInformation, "Anhänge hinzufügen")
                End If
            Next
        End If
        If cboAAnhaenge.Items.Count <> Nothing Then
            cboAAnhaenge.SelectedItem = cboAAnhaenge.Items(cboAAnhaenge.Items.Count - 1)
        End If
    End Sub

    Private Sub cmdFAnhaengeLoeschen_Click(sender As Object, e As EventArgs) Handles cmdFAnhaengeLoeschen.Click
        Dim Counter As Integer
        For Counter = 0 To cboFAnhaenge.Items.Count - 1
            cboFAnhaenge.Items.Remove(Counter)
        Next
        ' Clear empties the list and the Text reset removes the value still shown in the combo
        ' box's edit area.
        cboFAnhaenge.Items.Clear()

        cboFAnhaenge.Text = ""
    End Sub
    Private Sub cmdAAnhaengeLoeschen_Click(sender As Object, e As EventArgs) Handles cmdAAnhaengeLoeschen.Click
        Dim Counter As Integer
        For Counter = 0 To cboAAnhaenge.Items.Count - 1
            cboAAnhaenge.Items.Remove(Counter)
        Next
        cboAAnhaenge.Items.Clear()

        cboAAnhaenge.Text = ""
    End Sub

    ''' <summary>
    ''' Reads the version from the shop's API. It returns the Boolean False when GetCredentials
    ''' yields an empty string, and an empty string when the request or JSON parsing fails, because
    ''' the Catch discards every exception.
    ''' </summary>
    Function GetShopwareVersion()
        Dim sVersionResult As String = ""
        Dim sUrlCredentials As String
        Dim webclient As New System.Net.WebClient
        Dim result As String
        Dim sAnfrage As String
        sUrlCredentials = GetCredentials()

        If sUrlCredentials = "" Then
            GetShopwareVersion = False
        Else

            ' Example request: "<api>?URL=<host>&apikey=<secret>&mode=20&section=version".
            sAnfrage = sUrlCredentials & "&mode=20&section=version"

            Try
                result = webclient.DownloadString(sAnfrage)

                Dim get_serializer As New JavaScriptSerializer()
                Dim objText As IDictionary(Of String, Object) = get_serializer.Deserialize(Of IDictionary(Of String, Object))(result)

                ' Expects a JSON object whose "data" member holds a "version" member; any other
                ' shape throws and leaves the result empty.
                sVersionResult = objText("data")("version")
            Catch ex As Exception
            End Try

            GetShopwareVersion = sVersionResult

        End If
    End Function

    ''' <summary>
    ''' Builds the query URL from three stored properties, with the API value as the base address
    ''' and the host and key as query parameters. Only the API value and the secret are required; an
    ''' empty host still produces a URL.
    ''' </summary>
    Function GetCredentials() As String
        Dim sShopApi As String
        Dim sShopApiSecret As String
        Dim sShopHost As String

        sShopApi = Convert.ToString(MeltedorSupport._mandant.PropertyManager.GetValue(71089))
        sShopApiSecret = Convert.ToString(MeltedorSupport._mandant.PropertyManager.GetValue(71090))
        sShopHost = Convert.ToString(MeltedorSupport._mandant.PropertyManager.GetValue(71091))

        ' Or evaluates both sides; an empty result tells GetShopwareVersion to skip the request,
        ' and the message box appears while the form is loading.
        If sShopApi = "" Or sShopApiSecret = "" Then
            GetCredentials = ""
            MsgBox("Es sind keine gültigen Anmeldedaten hinterlegt!", vbExclamation, "Fehlerhafte Anmeldung")
        Else
            GetCredentials = sShopApi & "?URL=" & sShopHost & "&apikey=" & sShopApiSecret
        End If

    End Function
    ''' <summary>
    ''' Collects recipient, subject, body and attachments for the active case type and passes them
    ''' to EmailSenden.
    ''' </summary>
    Sub VorbereitungMail()
        Dim aAttachment(9) As String
        'Counter für die Anzahl der Dateien
        Dim iAttachmentCounter As Integer = 0
        Dim sHTML As String
        Dim sTo As String
        Dim sKunde As String
        'Setzen des Empfängers für die Mail in Abhängigkeit von der Supportanfrage
        '******************************Supportanfrage Shopware**************************************
        If Mode = 1 Then
            ' Modes 1 and 2 use the same recipient and differ only in the subject text. Any other
            ' mode leaves the recipient empty, so adding it in EmailSenden fails and that error is
            ' shown in its Catch.
            sTo = "shopware@supportvendor.example"
            sKunde = "Shopware Support"

            '*****************************Supportanfrage ITscope**************************************
        ElseIf Mode = 2 Then
            sTo = "shopware@supportvendor.example"
            sKunde = "ITscope Support"
            '*****************************Supportanfrage sonstiges************************************
        Else
            sTo = ""
            sKunde = "Sonstige Supportanfrage"
        End If
        '*******************************************************************************************

        If radFehler.Checked Then
            'Dateien aus Fehlerbereich übernehmen
            For Counter As Integer = 0 To cboFAnhaenge.Items.Count - 1
                aAttachment(Counter) = cboFAnhaenge.Items(Counter)
                iAttachmentCounter = iAttachmentCounter + 1
            Next
        ElseIf radAnfrage.Checked Then
            'Dateien aus Anfragebereich übernehmen
            For Counter As Integer = 0 To cboAAnhaenge.Items.Count - 1
                aAttachment(Counter) = cboAAnhaenge.Items(Counter)
                iAttachmentCounter = iAttachmentCounter + 1
            Next
        End If
        'Textzusammenstellung
        sHTML = createHTML()

        'Verweis zur Erstellung der Mail und Übergabe der erstellten Felder
        EmailSenden(sTo, sKunde, sHTML, txtFirma.Text, aAttachment, iAttachmentCounter)
    End Sub

    ''' <summary>
    ''' Returns five table rows, one per yes/no question of the error form. An unanswered question
    ''' still gets its row, with only the question cell.
    ''' </summary>
    Function CheckRadioButton()
        Dim sTabellenzeilen As String = "<tr><td>Tritt der Fehler auch auf anderen Clients auf?</td>"
        If radClientsJaAlle.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Ja auf Allen</td>"
        ElseIf radClientsJa.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Ja</td>"
        ElseIf radClientsNein.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Nein</td>"
        End If
        sTabellenzeilen = sTabellenzeilen + "</tr>"

        sTabellenzeilen = sTabellenzeilen + "<tr><td>Wurde bereits ein Neustart durchgeführt?</td>"
        If radNeustartJa.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Ja</td>"
        ElseIf radNeustartNein.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Nein</td>"
        End If
        sTabellenzeilen = sTabellenzeilen + "</tr>"

        sTabellenzeilen = sTabellenzeilen + "<tr><td>Ist der Fehler reproduzierbar?</td>"
        If radReproduzierbarJa.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Ja</td>"
        ElseIf radReproduzierbarNein.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Nein</td>"
        End If
        sTabellenzeilen = sTabellenzeilen + "</tr>"

        sTabellenzeilen = sTabellenzeilen + "<tr><td>Wird ein Terminalserver verwerdet?</td>"
        If radTerminalJa.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Ja</td>"
        ElseIf radTerminalNein.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Nein</td>"
        End If
        sTabellenzeilen = sTabellenzeilen + "</tr>"

        sTabellenzeilen = sTabellenzeilen + "<tr><td>Trat der Fehler schon einmal auf?</td>"
        If radWiederholtJa.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Ja</td>"
        ElseIf radWiederholtNein.Checked = True Then
            sTabellenzeilen = sTabellenzeilen + "<td>Nein</td>"
        End If
        sTabellenzeilen = sTabellenzeilen + "</tr>"

        Return sTabellenzeilen
    End Function
    ''' <summary>
    ''' Builds the HTML body as four labelled sections: versions, details, description and contact
    ''' data. Label texts are used as row captions, so renaming a label changes the mail. Field text
    ''' is inserted as is, so characters such as "&lt;" in a description are read as HTML.
    ''' </summary>
    Function createHTML()
        Dim sDetails As String
        Dim sBeschreibung As String
        Dim sKontaktdaten As String
        Dim sVersionen As String

        If Mode = 1 Then
            ' Mode 1 adds a fourth row from getGrundlageneinstellung.
            sVersionen = "<table><tr><td>" & lblSVersion1.Text & "</td>" & "<td>" & lblSNr1.Text & "</td>" & "</tr>" & "<tr>" & "<td>" & lblSVersion2.Text & "</td>" & "<td>" & lblSNr2.Text & "</td>" & "</tr>" & "<tr>" & "<td>" & lblSVersion3.Text & "</td>" & "<td>" & lblSNr3.Text & "</td>" & "</tr>" & "<tr>" & "<td>GrundlagenShopware: </td>" & "<td>" & getGrundlageneinstellung() & "</td>" & "</tr>" & "</table>" & "<br>"
        ElseIf Mode = 2 Then
            sVersionen = "<table>" & "<tr><td>" & lblITVersion1.Text & "</td>" & "<td>" & lblITNr1.Text & "</td>" & "</tr>" & "<tr><td>" & lblITVersion2.Text & "</td>" & "<td>" & lblITNr2.Text & "</td>" & "</tr>" & "</table>" & "<br>"
        Else
        End If

        'Textzusammenstellung von Details, Beschreibung und Kontaktdaten für die Mail
        If radFehler.Checked Then
            sDetails = "<table><tr><td>" & lblFWann.Text & "</td>" _
                    & "<td>" & txtFWann.Text & "</td>" _
                    & "</tr><tr>" _
                    & "<td>" & lblFUser.Text & "</td>" _
                    & "<td>" & txtFUser.Text & "</td>" _
                    & "</tr><tr>" _
                    & "<td>" & lblFAktion.Text & "</td>" _
                    & "<td>" & txtFAktion.Text & "</td>" _
                    & "</tr>"

            ' The question rows are appended before the table is closed, so they continue the same
            ' details table.
            sDetails = (sDetails) & CheckRadioButton() & "</table><br>"
            sBeschreibung = "<br>" & txbFehler.Text & "<br><br>"

        ElseIf radAnfrage.Checked Then
            sDetails = "<table><tr><td>" _
                & lblAUser.Text & "</td>" _
                & "<td>" & txtAUser.Text & "</td>" _
                & "</tr></table>" _
                & "<br>"

            sBeschreibung = "<br>" & txbAnfrage.Text & "<br><br>"
        End If

        sKontaktdaten = "<table><tr><td>" & lblFirma.Text & "</td>" _
                        & "<td>" & txtFirma.Text & "</td>" _
                        & "</tr><tr>" _
                        & "<td>" & lblName.Text & "</td>" _
                        & "<td>" & txtName.Text & "</td>" _
                        & "</tr><tr>" _
                        & "<td>" & lblRufnummer.Text & "</td>" _
                        & "<td>" & txtRufnummer.Text & "</td>" _
                        & "</tr><tr>" _
                        & "<td>" & lblMail.Text & "</td>" _
                        & "<td>" & txtMail.Text & "</td>" _
                        & "</tr></table>"

        ' In an HTML body vbCrLf does not render as a line break; the visible spacing comes from
        ' the tables and the <br> tags.
        Return "Versionen:" & vbCrLf & sVersionen & vbCrLf & vbCrLf & "Details:" & vbCrLf & sDetails & vbCrLf & vbCrLf & "Beschreibung:" & vbCrLf & sBeschreibung & vbCrLf & vbCrLf & "Kontaktdaten" & vbCrLf & sKontaktdaten
    End Function
    ''' <summary>
    ''' Sends the message over SMTP with SSL on port 587 using fixed account credentials. The form
    ''' closes only after a successful send; on failure an error box appears and the form stays open
    ''' so the user can retry.
    ''' </summary>
    Sub EmailSenden(sTo As String, sSubject As String, sBody As String, Kunde As String, Optional sAttachment() As String = Nothing, Optional iAttachmentCount As Integer = 0, Optional sBCC As String = "")
        'Aufsetzen des Mailinhalts, Emailaufbereitung
        Dim mailMessage As New MailMessage
        Dim cred As New System.Net.NetworkCredential
        Dim smtpserver As System.Net.Mail.SmtpClient
        Dim mailAttachment As Attachment
        Dim iCounter As Integer = 0

        cred.UserName = "support.sender@mail.example"
        cred.Password = "SMTP_PASSWORD_PLACEHOLDER"

        mailMessage.IsBodyHtml = True

        smtpserver = New SmtpClient
        smtpserver.EnableSsl = True
        smtpserver.Host = "smtp.gmx.de"
        smtpserver.Port = 587
        smtpserver.UseDefaultCredentials = False
        smtpserver.Credentials = cred

        'Anzahl der anzuhängenden Dateien
        If iAttachmentCount > 0 Then
            iAttachmentCount = iAttachmentCount - 1
            'Anhänge hinzufügen falls vorhanden
            For Counter As Integer = 0 To iAttachmentCount
                mailAttachment = New Attachment(sAttachment(iCounter))
                mailMessage.Attachments.Add(mailAttachment)
                iCounter = iCounter + 1
            Next
        End If

        Try
            'Versenden der E-Mail
            mailMessage.From = New MailAddress("support.sender@mail.example", Kunde)
            mailMessage.To.Add(sTo)
            mailMessage.Subject = sSubject
            mailMessage.Body = sBody
            smtpserver.Send(mailMessage)
            MsgBox("Der Fall wurde erfolgreich gemeldet!", vbInformation, "SupportAnfrage")
            Me.Close()

        Catch ex As Exception
            ' Err.Number is shown next to the .NET exception text and stack trace.
            MsgBox("Fehlercode: " & Err.Number & vbCrLf & ex.Message & ex.StackTrace.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a stored setting to a readable version range. The value is read negated, so a stored -3
    ''' becomes 3 and yields "5 (5.0 - 5.1.6)". Values outside 1 to 4 are negated back, so a stored
    ''' 7 becomes -7 and is shown as "7".
    ''' </summary>
    Function getGrundlageneinstellung()
        Dim iGrundlageneinstellung As Integer
        Dim sVersionGrundlageneinstellung As String
        iGrundlageneinstellung = (MeltedorSupport._mandant.PropertyManager.GetValue(71088)) * -1

        Select Case iGrundlageneinstellung
            Case 1
                sVersionGrundlageneinstellung = "4 (4.0.5 - 4.1.4)"
            Case 2
                sVersionGrundlageneinstellung = "4 (mind. 4.2.1)"
            Case 3
                sVersionGrundlageneinstellung = "5 (5.0 - 5.1.6)"
            Case 4
                sVersionGrundlageneinstellung = "5 (mind. 5.2.2)"
            Case Else
                sVersionGrundlageneinstellung = Convert.ToString(iGrundlageneinstellung * -1)
        End Select

        Return sVersionGrundlageneinstellung

    End Function
End Class
