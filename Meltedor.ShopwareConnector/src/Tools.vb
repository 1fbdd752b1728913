Imports System.IO
Imports Sagede.OfficeLine.Data
Imports System.Net
Imports Microsoft.Win32
Imports System.Text
Imports Sagede.OfficeLine.Data.Devices.Main
Imports jaldeto.Shopware81.Model
Imports jaldeto.Shopware81.Connector
Imports System.ComponentModel
Imports Sagede.Core.Tools
Imports Sagede.Core.UI
Imports Sagede.Core.Configuration
Imports Sagede.Shared.Core
Imports Sagede.OfficeLine.Shared
Imports System.Xml
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

''' <summary>
''' Collects shared helpers for a connector that moves data between an ERP client
''' (ShopwareConnector._mandant, its database and its numbered properties) and a web shop. Most shop
''' calls start from the query URL built by GetCredentials and add "&amp;mode=..." for the action,
''' while NETRequest calls the shop's REST article endpoint. Results and failures go to dialogs, to
''' the logger or to text files in the folder held in property 71067. The license routine has a set
''' order: gPruefeBerechtigung first calls Lizenzupdate_pruefen, which may download and re-encode
''' the license text. It then decodes the stored text into feature flags on ShopwareConnector.
''' FehlerTime is shared state: get_ServerDate sets it and Lizenzupdate_pruefen reads it to pick the
''' refresh interval.
''' </summary>
Module Tools
    ''' <summary>
    ''' Set by get_ServerDate: False when the license service returned the date, True when it fell
    ''' back to NTP. Lizenzupdate_pruefen reads it to choose a 1-day or a 5-day refresh interval, so
    ''' get_ServerDate must run before that check.
    ''' </summary>
    Public FehlerTime As Boolean = False

    ''' <summary>
    ''' Builds the base query URL that the shop gateway calls extend with "&amp;mode=...". With API
    ''' A, host H and secret S the result is "A?URL=H&amp;apikey=S". An empty return means
    ''' credentials are missing, and callers such as IDelete_Cache and IDeleteVarianten stop on it.
    ''' The user also gets a dialog each time, so calling this in a loop can show the dialog
    ''' repeatedly.
    ''' </summary>
    Public Function GetCredentials() As String
        Dim shop_api As String = Convert.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71089))
        Dim shop_api_secret As String = Convert.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71090))
        Dim shop_host As String = Convert.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71091))

        ' Convert.ToString turns a missing (Nothing) property into "", so an unset value counts as
        ' empty. Only the API value and the secret are checked here, so an empty host still
        ' produces a URL.
        If (shop_api = "" Or shop_api_secret = "") Then
            GetCredentials = String.Empty
            MsgBox("Es sind keine gültigen Anmeldedaten hinterlegt!", vbOKOnly + vbExclamation, "Fehlerhafte Anmeldung")
        Else
            GetCredentials = shop_api + "?URL=" + shop_host + "&apikey=" + shop_api_secret
        End If
    End Function

    ''' <summary>
    ''' Returns the host value in property 71091, the same base that NETRequest puts in front of
    ''' "/api/articles". An empty value shows a dialog and returns String.Empty, which callers must
    ''' test for.
    ''' </summary>
    Public Function GetURL() As String
        Dim shop_host As String = Convert.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71091))

        If (shop_host = "") Then
            GetURL = String.Empty
            MsgBox("Es ist keine gültige URL hinterlegt!", vbOKOnly + vbExclamation, "Fehlerhafte URL")
        Else
            GetURL = shop_host
        End If
    End Function


    ''' <summary>
    ''' Maps an ERP unit name to the shop's numeric unit ID through the unit mapping table. Returns
    ''' 0 both for an empty unit, with no dialog, and for an unmapped unit, after a warning dialog.
    ''' Callers therefore cannot tell these two cases apart by the result.
    ''' </summary>
    Public Function GetUnitID(ByVal Mengeneinheit As String) As Long
        Dim szSQL As String
        Dim rsInfo As IGenericRecordset

        If Mengeneinheit = "" Then
            GetUnitID = 0
            Exit Function
        End If
        ' ReplaceHochkomma doubles any apostrophe so the value stays inside the SQL literal; for
        ' example O'Ring is sent as 'O''Ring'.
        szSQL = "SELECT UnitID FROM jaldetoWebshopEinheiten WHERE Mengeneinheit ='" & ReplaceHochkomma(Mengeneinheit) & "'"
        rsInfo = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rsInfo.Open(szSQL)
        If Not rsInfo.EOF Then
            ' If the mapping table holds duplicates for one unit, the first row the query returns
            ' wins.
            GetUnitID = rsInfo("UnitID")
        Else
            MsgBox("Für die Mengeneinheit " & Mengeneinheit & " wurde noch kein Mapping hinterlegt!", vbOKOnly + vbExclamation, "Mengeneinheit")
            GetUnitID = 0
        End If
    End Function

    ''' <summary>
    ''' InStrRev returns 0 when there is no backslash, so Mid then starts at 1 and the whole string
    ''' comes back. For "C:\img\a.jpg" the last backslash is at 7 and Mid from 8 gives "a.jpg".
    ''' </summary>
    Public Function GetFileFromPath(ByVal strPath As String) As String
        'Gibt von einem Pfad den Dateinamen zurück.
        GetFileFromPath = Strings.Mid(strPath, InStrRev(strPath, "\") + 1)
    End Function


    ''' <summary>
    ''' Opens the first-time data form modally for one web shop. WebshopID is set before ShowDialog
    ''' so the form has it when it loads, and the call blocks until the form is closed.
    ''' </summary>
    Public Sub IAddDataFirstTime(ByVal WebshopID As Integer)
        Dim frm As New frmAddDataFirstTime
        frm.WebshopID = WebshopID
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Appends one error block (time, article number, request string, error text) to a log in the
    ''' property-71067 folder. The folder and file name are joined with no separator added, so the
    ''' property must end with a path separator. Any I/O error is swallowed so logging can never
    ''' stop the caller's work.
    ''' </summary>
    Public Sub FehlerinTextFile(ByVal Artikelnummer As String, ByVal dlString As String, ByVal myResult As String, Optional ByVal Datei As String = "")
        Try
            Dim oFile As System.IO.StreamWriter
            If Datei <> "" Then
                ' The second argument True opens the file for appending, so blocks from earlier
                ' runs stay in place.
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & Datei, True)
            Else
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & "Fehler_ShopUpload.txt", True)
            End If

            ' Date.Now is written in the current culture's format, the same as the Start and End
            ' markers of the other writers.
            oFile.WriteLine(Date.Now)
            oFile.WriteLine("Artikelnummer: " & Artikelnummer)
            oFile.WriteLine("dlString: " & dlString)
            oFile.WriteLine("Error: " & myResult)
            oFile.WriteLine("-----------------------------------------------------------------------")
            oFile.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appends free text plus the separator line to the same default error log as FehlerinTextFile,
    ''' or to Datei when it is given. Errors are ignored the same way.
    ''' </summary>
    Public Sub TextinTextFile(ByVal Text As String, Optional ByVal Datei As String = "")
        Try
            Dim oFile As System.IO.StreamWriter
            If Datei <> "" Then
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & Datei, True)
            Else
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & "Fehler_ShopUpload.txt", True)
            End If

            oFile.WriteLine(Text)
            oFile.WriteLine("-----------------------------------------------------------------------")
            oFile.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes the closing "Ende" marker. It pairs with AnfangFehlerTextFile or AnfangTextFile on
    ''' the same Datei, so one run's entries sit between a Start and an Ende line.
    ''' </summary>
    Public Sub EndeFehlerTextFile(Optional ByVal Datei As String = "")
        Try
            Dim oFile As System.IO.StreamWriter
            If Datei <> "" Then
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & Datei, True)
            Else
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & "Fehler_ShopUpload.txt", True)
            End If
            oFile.WriteLine("Ende: " & Date.Now)
            oFile.WriteLine("-----------------------------------------------------------------------")
            oFile.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Appends a "Start" marker and keeps the existing content, so several runs build up in one
    ''' file. AnfangTextFile is the variant that starts the file fresh.
    ''' </summary>
    Public Sub AnfangFehlerTextFile(Optional ByVal Datei As String = "")
        Try
            Dim oFile As System.IO.StreamWriter
            If Datei <> "" Then
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & Datei, True)
            Else
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & "Fehler_ShopUpload.txt", True)
            End If
            oFile.WriteLine("Start: " & Date.Now)
            oFile.WriteLine("-----------------------------------------------------------------------")
            oFile.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same marker as AnfangFehlerTextFile, but the file is opened with append set to False, which
    ''' truncates it. Call it before any other writer for the same file in a run, or the earlier
    ''' entries of that run are lost.
    ''' </summary>
    Public Sub AnfangTextFile(Optional ByVal Datei As String = "")
        Try
            Dim oFile As System.IO.StreamWriter
            If Datei <> "" Then
                ' False overwrites the file instead of appending to it.
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & Datei, False)
            Else
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & "Fehler_ShopUpload.txt", False)
            End If
            oFile.WriteLine("Start: " & Date.Now)
            oFile.WriteLine("-----------------------------------------------------------------------")
            oFile.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Warnings go to a default file of their own, separate from the error log, unless Datei names
    ''' another file. The block has no request-string line, unlike FehlerinTextFile.
    ''' </summary>
    Public Sub WarninginTextFile(ByVal Artikelnummer As String, ByVal myResult As String, Optional ByVal Datei As String = "")
        Try
            Dim oFile As System.IO.StreamWriter
            If Datei <> "" Then
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & Datei, True)
            Else
                oFile = My.Computer.FileSystem.OpenTextFileWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & "Warning_Articles.txt", True)
            End If

            oFile.WriteLine(Date.Now)
            oFile.WriteLine("Artikelnummer: " & Artikelnummer)
            oFile.WriteLine("Warning: " & myResult)
            oFile.WriteLine("-----------------------------------------------------------------------")
            oFile.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Escapes text so it can sit inside a JSON string that is sent in a gateway query URL.
    ''' Backslashes and quotes are always escaped; &amp;, # and + are percent-encoded when bKat is
    ''' set or property 71103 is 0; line breaks become &lt;br&gt; for plain text or are dropped for
    ''' HTML. ReplaceString must not be Nothing, because the Contains checks below would throw.
    ''' There is no declared return type, so the String comes back as Object.
    ''' </summary>
    Public Function ReplaceZeichen(ByVal ReplaceString As String, Optional ByVal html As Boolean = False, Optional ByVal bKat As Boolean = False)
        Dim NewString As String = ""

        ' Any of these tags marks the text as HTML, even if the caller passed html False. A caller
        ' therefore cannot force plain-text handling for text that contains markup.
        If ReplaceString.Contains("<p>") Or ReplaceString.Contains("<li>") Or ReplaceString.Contains("<strong>") Or ReplaceString.Contains("</span>") Or ReplaceString.Contains("<br>") Then
            html = True
        End If

        ' Category text is always percent-encoded, whatever property 71103 says.
        If bKat = True Then
            ' Backslashes are escaped before quotes. Otherwise the backslash added in front of a
            ' quote would be doubled too: a"b would become a\\"b instead of a\"b, and the JSON
            ' string would end early.
            NewString = Replace(ReplaceString, "\", "\\")
            NewString = Replace(NewString, Chr(34), "\" & Chr(34))
            ' These characters have a meaning inside a URL: & separates the gateway parameters, #
            ' starts a fragment and + can be read as a space. Encoding them keeps the text within
            ' its one parameter.
            NewString = Replace(NewString, "&", "%26")
            NewString = Replace(NewString, "#", "%23")
            NewString = Replace(NewString, "+", "%2B")
        ElseIf ShopwareConnector._mandant.PropertyManager.GetValue(71103) = 0 Then
            NewString = Replace(ReplaceString, "\", "\\")
            NewString = Replace(NewString, Chr(34), "\" & Chr(34))
            NewString = Replace(NewString, "&", "%26")
            NewString = Replace(NewString, "#", "%23")
            NewString = Replace(NewString, "+", "%2B")
        Else
            NewString = Replace(ReplaceString, "\", "\\")
            NewString = Replace(NewString, Chr(34), "\" & Chr(34))
        End If

        ' For plain text, CRLF is replaced first so a pair becomes one <br>. If LF and CR were
        ' replaced separately first, "a" CRLF "b" would turn into a<br><br>b.
        If html = False Then
            NewString = Replace(NewString, Chr(13) & Chr(10), "<br>")
            NewString = Replace(NewString, Chr(10), "<br>")
            NewString = Replace(NewString, Chr(13), "<br>")
        Else
            NewString = Replace(NewString, Chr(13) & Chr(10), "")
            NewString = Replace(NewString, Chr(10), "")
            NewString = Replace(NewString, Chr(13), "")
            NewString = Replace(NewString, "<div>&nbsp;</div>", "<br>")
            NewString = Replace(NewString, "&lt;", "<")
            NewString = Replace(NewString, "&quot;", "\" & Chr(34))
            NewString = Replace(NewString, "&gt;", ">")
        End If

        ' These entity replacements match only where & was not percent-encoded above. After
        ' encoding, an entity reads %26nbsp; and passes through unchanged. The div replacement
        ' runs before this line so that the whole "<div>&nbsp;</div>" is still caught as one unit.
        NewString = Replace(NewString, "&nbsp;", " ")
        NewString = Replace(NewString, vbTab, "")

        ' Turns a Nothing result into "" so callers always receive a String.
        If NewString Is Nothing Then
            NewString = ""
        End If
        ReplaceZeichen = NewString
    End Function

    ''' <summary>
    ''' Doubles each apostrophe for use inside a single-quoted SQL literal, e.g. O'Neil becomes
    ''' O''Neil. The return type is not declared, so the result is Object.
    ''' </summary>
    Public Function ReplaceHochkomma(ByVal ReplaceString As String)
        ReplaceHochkomma = Replace(ReplaceString, "'", "''")
    End Function

    ''' <summary>
    ''' Uploads the files linked to a main article, where AuspraegungID is 0 so variant rows are
    ''' left out. Images and downloads each run only when their property (71307, 71309) is -1, the
    ''' true value of these switches. Each file is tried on its own: one failure is logged and the
    ''' loop moves on to the next row.
    ''' </summary>
    Public Sub UploadMedien(ByVal Artikelnummer As String, ByVal WebshopID As Integer, Optional ByVal bService As Boolean = False)
        Dim szSQL As String
        Dim rsImages As IGenericRecordset
        Dim Counter As Integer
        Dim Backslash As Integer

        'Medien
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71307)) = -1 Then
            Logger.LogInformation("Upload Medien Artikel: " & Artikelnummer)

            ' The query selects by client, web shop and article. Each row holds a full local path,
            ' which IBildUpload receives as DateiPfad.
            szSQL = "SELECT Bild As Bildpfad FROM jaldetoWebshopImages WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND WebshopID = " & WebshopID & " AND AuspraegungID=0 AND Artikelnummer='" & ReplaceHochkomma(Artikelnummer) & "'"
            rsImages = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
            rsImages.Open(szSQL)
            Counter = 1
            Do Until rsImages.EOF
                Try
                    ' The position of the last backslash splits the file name off the path, as
                    ' GetFileFromPath does. With no backslash the whole value is used as the name.
                    Backslash = InStrRev(rsImages("Bildpfad"), "\")
                    ' IBildUpload catches FTP and file errors itself and returns False; this Catch
                    ' sees only what escapes it, such as a path value that cannot be read as text.
                    ' bService is passed on, so in service mode failures are logged rather than
                    ' shown.
                    IBildUpload(Mid(rsImages("Bildpfad"), Backslash + 1), rsImages("Bildpfad"), True, bService)
                Catch ex As Exception
                    FehlerinTextFile(Artikelnummer, "", "Fehler beim Upload der Datei", "Fehler_ShopAktualisierung_Bilder.txt")
                    Logger.LogError("Upload Medien Artikel: " & Artikelnummer & " | " & ex.Message)
                End Try

                Counter = Counter + 1
                ' MoveNext runs after the Try block, so a failed row never stops the iteration.
                rsImages.MoveNext()
            Loop
            rsImages.Close()
        End If

        'Downloads
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71309)) = -1 Then

            ' Downloads use their own table and error log. IDownloadUpload has no service flag, so
            ' a failure there always shows a dialog, even in service runs.
            szSQL = "SELECT PDF As PDFpfad FROM jaldetoWebshopDownloads WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND WebshopID = " & WebshopID & " AND AuspraegungID=0 AND Artikelnummer='" & ReplaceHochkomma(Artikelnummer) & "'"
            rsImages = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
            rsImages.Open(szSQL)
            Counter = 1
            Do Until rsImages.EOF
                Try
                    Backslash = InStrRev(rsImages("PDFpfad"), "\")
                    IDownloadUpload(Mid(rsImages("PDFpfad"), Backslash + 1), rsImages("PDFpfad"), True)
                Catch ex As Exception
                    FehlerinTextFile(Artikelnummer, "", "Fehler beim Upload der Datei", "Fehler_ShopAktualisierung_Downloads.txt")
                End Try
                Counter = Counter + 1
                rsImages.MoveNext()
            Loop
            rsImages.Close()
        End If

    End Sub

    ''' <summary>
    ''' Opens the default mail program through a mailto URI. AddMailParam joins the parts so that
    ''' the first gets "?" and later ones "&amp;": Recipient r, Subject s and Body b give "mailto:
    ''' r?subject=s&amp;body=b". Apart from line breaks, values are not encoded, so an &amp; inside
    ''' Subject would start a new parameter.
    ''' </summary>
    Public Sub ISendMail(ByVal Recipient As String, ByVal Subject As String, Optional ByVal Body As String = "")
        Dim Mailparam As String = ""

        If Subject.Length > 0 Then AddMailParam(Mailparam, "subject=" & Subject)
        ' Line feeds and carriage returns are swapped for percent codes because a raw line break
        ' cannot stand inside a URI.
        If Body.Length > 0 Then AddMailParam(Mailparam, "body=" & Body.Replace(vbLf, "%0d").Replace(vbCr, "%0a"))

        System.Diagnostics.Process.Start("mailto: " & Recipient & Mailparam)

    End Sub

    ''' <summary>
    ''' sAllParam is ByRef, so each call extends the caller's string in place.
    ''' </summary>
    Private Sub AddMailParam(ByRef sAllParam As String, ByVal sParam As String)
        If sAllParam = String.Empty Then
            sAllParam = "?" & sParam
        Else
            sAllParam &= "&" & sParam
        End If
    End Sub

    ''' <summary>
    ''' Removes one article's rows for this client and web shop from six local shop tables: article,
    ''' node, categories, variants, images and downloads. The statements run one after another with
    ''' no transaction shown, so if one fails, the later ones do not run and the earlier deletes
    ''' stay. The shop itself is not touched.
    ''' </summary>
    Public Sub ClearTabellen(ByVal Artikelnummer As String, ByVal WebshopID As Integer)
        Dim szSQL As String

        szSQL = "DELETE FROM jaldetoWebshopArtikel WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & ReplaceHochkomma(Artikelnummer) & "' AND WebshopID=" & WebshopID & ""
        CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)

        szSQL = "DELETE FROM jaldetoWebshopArtikelNode WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & ReplaceHochkomma(Artikelnummer) & "' AND WebshopID=" & WebshopID & ""
        CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)

        szSQL = "DELETE FROM jaldetoWebshopArtikelKategorien WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & ReplaceHochkomma(Artikelnummer) & "' AND WebshopID=" & WebshopID & ""
        CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)

        szSQL = "DELETE FROM jaldetoWebshopArtikelVarianten WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & ReplaceHochkomma(Artikelnummer) & "' AND WebshopID=" & WebshopID & ""
        CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)

        szSQL = "DELETE FROM jaldetoWebshopImages WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & ReplaceHochkomma(Artikelnummer) & "' AND WebshopID=" & WebshopID & ""
        CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)

        szSQL = "DELETE FROM jaldetoWebshopDownloads WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & ReplaceHochkomma(Artikelnummer) & "' AND WebshopID=" & WebshopID & ""
        CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)

    End Sub

    ''' <summary>
    ''' The parameter has no type, so it is Object. It is stored in the shared
    ''' AddArticles.FailArticle, where GetFailArticle reads it back, so the value is visible to all
    ''' callers until it is set again.
    ''' </summary>
    Public Sub SetFailArticle(Artikelnummer)
        AddArticles.FailArticle = Artikelnummer
    End Sub

    Public Function GetFailArticle() As String
        GetFailArticle = AddArticles.FailArticle
    End Function

    ''' <summary>
    ''' Clears the Updated flag of the article in every web shop of this client, since the WHERE has
    ''' no WebshopID.
    ''' </summary>
    Public Sub ResetArticleUpdated(ByVal Artikelnummer As String)
        Dim szSQL As String

        szSQL = "UPDATE jaldetoWebshopArtikel SET Updated=0 WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & ReplaceHochkomma(Artikelnummer) & "'"
        CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)
    End Sub

    ''' <summary>
    ''' Refreshes the license if it is due, then decodes the stored license text into the feature
    ''' flags on ShopwareConnector and returns True. It returns False without a dialog when nothing
    ''' is stored, and False with a dialog when the suffix is unknown or any step throws. Because
    ''' Lizenzupdate_pruefen runs inside the Try, a failed date lookup also ends in the license
    ''' dialog.
    ''' </summary>
    Public Function gPruefeBerechtigung(ByVal KundenNr As String, ByVal Version As String) As Boolean
        Dim Funktionen As String
        Dim sBerechtigungen As String           'Berechtigungen die abgefragt werden.
        Dim iBerechtigungen As Integer          'Berechtigungen des Benutzers als Integer
        Dim sBerechtigungsString As String      'Berechtigungen des Benutzers in einem String auf 0 und 1 aufgeschlüsselt.
        Dim szSQL As String
        Dim rs As IGenericRecordset
        Dim oDatabase As IGenericConnection = CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection
        Dim oDataLookup As GenericDataLookup = New GenericDataLookup(oDatabase)
        Try
            ' The refresh comes first so that the value read below can be the one just downloaded.
            Lizenzupdate_pruefen(KundenNr, Version)

            ' The license lives in the KHKGruppen row with Typ 50100 and Gruppe 'Funktionen' for
            ' this client. LizenzUpdate writes the same row.
            Funktionen = ConversionHelper.ToString(oDataLookup.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & ShopwareConnector._mandant.Id & " AND Typ = 50100 AND Gruppe = 'Funktionen'"))

            If Funktionen = "" Then
                gPruefeBerechtigung = False
                Exit Function
            End If

            ' Reverses the EncodeString applied in LizenzUpdate, using the same key.
            Funktionen = DecodeString(Funktionen, "meltedor")

            ' The subshop digit sits at character 16 for texts starting "Demo" and at character 10
            ' otherwise. A non-digit there makes CInt throw, which lands in the Catch.
            If Left(Funktionen, 4) = "Demo" Then
                ShopwareConnector.bSubshops = CInt(Mid(Funktionen, 16, 1))
            Else
                ShopwareConnector.bSubshops = CInt(Mid(Funktionen, 10, 1))
            End If

            ' The suffix fixes where the three-digit permission number sits: just in front of the
            ' 3-, 5- or 6-character suffix. For "ABC123SW4" (length 9), Mid from 9-5=4 for 3
            ' characters gives "123". The three tests never overlap, because "SW4CS" ends in "4CS"
            ' and "SW4CSK" ends in "CSK", not "SW4".
            If Right(Funktionen, 3) = "SW4" Then
                iBerechtigungen = CInt(Mid(Funktionen, Len(Funktionen) - 5, 3))
            ElseIf Right(Funktionen, 5) = "SW4CS" Then
                iBerechtigungen = CInt(Mid(Funktionen, Len(Funktionen) - 7, 3))
            ElseIf Right(Funktionen, 6) = "SW4CSK" Then
                iBerechtigungen = CInt(Mid(Funktionen, Len(Funktionen) - 8, 3))
            Else
                GoTo Falsche_Lizenz
            End If

            ' The flags are read from the binary string counted from the left. For 181 the string
            ' is 10110101, so with SW4CSK bWebshop=1, bKundenmanagement=0, bCrossSelling=1,
            ' bShopware4=1, bLFRG=0, bLager=1, bDubletten=0 and bBestellstatus=1. The positions
            ' only line up when the number has the expected bit count: 8, 7 or 6.
            sBerechtigungsString = Dez2Bin(iBerechtigungen)
            If Right(Funktionen, 6) = "SW4CSK" Then
                ShopwareConnector.bBestellstatus = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 8, 1))
                ShopwareConnector.bDubletten = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 7, 1))
                ShopwareConnector.bLager = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 6, 1))
                ShopwareConnector.bLFRG = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 5, 1))
                ShopwareConnector.bShopware4 = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 4, 1))
                ShopwareConnector.bCrossSelling = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 3, 1))
                ShopwareConnector.bKundenmanagement = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 2, 1))
                ShopwareConnector.bWebshop = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 1, 1))
            ElseIf Right(Funktionen, 5) = "SW4CS" Then
                ShopwareConnector.bBestellstatus = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 7, 1))
                ShopwareConnector.bDubletten = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 6, 1))
                ShopwareConnector.bLager = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 5, 1))
                ShopwareConnector.bLFRG = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 4, 1))
                ShopwareConnector.bShopware4 = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 3, 1))
                ShopwareConnector.bCrossSelling = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 2, 1))
                ShopwareConnector.bWebshop = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 1, 1))
            Else
                ShopwareConnector.bBestellstatus = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 6, 1))
                ShopwareConnector.bDubletten = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 5, 1))
                ShopwareConnector.bLager = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 4, 1))
                ShopwareConnector.bLFRG = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 3, 1))
                ShopwareConnector.bShopware4 = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 2, 1))
                ShopwareConnector.bWebshop = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 1, 1))
                ' Plain SW4 always turns cross-selling off. bKundenmanagement is set only in the
                ' SW4CSK branch, so in the other two branches it keeps whatever value it had
                ' before.
                ShopwareConnector.bCrossSelling = 0
            End If
            gPruefeBerechtigung = True
        Catch
            MsgBox("Falsche Lizenzinformationen!", vbOKOnly + vbExclamation, "Falsche Lizenz")
            gPruefeBerechtigung = False
            Exit Function
        End Try
        ' Keeps a normal exit from running into the label below.
        Exit Function
' Reached only through the GoTo for an unknown suffix.
Falsche_Lizenz:
        MsgBox("Falsche Lizenzinformationen!", vbOKOnly + vbExclamation, "Falsche Lizenz")
        gPruefeBerechtigung = False
    End Function

    ''' <summary>
    ''' Converts a number to binary by repeated division by 2, putting each remainder in front. For
    ''' 5: 5\2=2 remainder 1 gives "1"; 2\2=1 remainder 0 gives "01"; 1\2=0 remainder 1 gives "101".
    ''' The string is then padded to "0101". Results shorter than four digits are padded to four;
    ''' longer ones are left as they are.
    ''' </summary>
    Public Function Dez2Bin(ByVal nWert As Integer) As String
        Dim i, anzahl As Integer
        Dim lstrBin As String, lngWert As Integer
        Dim oCollection As New Collection

        ' Setting 1 first ensures the loop body runs at least once, so 0 yields "0", which is then
        ' padded to "0000".
        lngWert = 1
        Do Until lngWert < 1
            lngWert = nWert \ 2
            lstrBin = nWert Mod 2 & lstrBin
            nWert = lngWert
        Loop

        If Len(lstrBin) < 4 Then
            anzahl = 4 - Len(lstrBin)
            For i = 1 To anzahl
                lstrBin = "0" & lstrBin
            Next i
        End If

        Dez2Bin = lstrBin

    End Function

    ''' <summary>
    ''' Shifts each character code down by the code of the key character at the same position, with
    ''' the key repeating. A result below 0 wraps by adding 255. For example, code 10 with key code
    ''' 20 gives -10+255=245, and EncodeString maps 245 back to 10. When strToDecode is empty the
    ''' loop never assigns a value, so the result is Nothing rather than "".
    ''' </summary>
    Public Function DecodeString(ByVal strToDecode As String, ByVal strPassword As String) As String
        Dim I As Long
        Dim ptrArray_Pass() As Integer
        Dim ptrArray_Decode() As Integer

        ' Index 0 of each array is unused; the key characters sit at 1 to Len.
        ReDim ptrArray_Pass(Len(strPassword))
        ReDim ptrArray_Decode(Len(strToDecode))

        For I = 1 To UBound(ptrArray_Pass)
            ' Right with length Len-I+1 starts at character I, and Asc reads its first character,
            ' so this stores the code of key character I. For "abc" and I=2, Right gives "bc" and
            ' Asc reads 'b'.
            ptrArray_Pass(I) = Asc(Right(strPassword, (Len(strPassword) - I) + 1))
        Next

        For I = 1 To Len(strToDecode)
            ' Same trick for the input. VirtPos picks key character ((I-1) mod key length)+1.
            DecodeString = DecodeString & Chr(GetOfIndex(Asc(Right(strToDecode, (Len(strToDecode) - I) + 1)), VirtPos(I, ptrArray_Pass)))
        Next
    End Function

    ''' <summary>
    ''' Subtracts with wrap-around: a negative difference gets 255 added. This is the inverse of
    ''' addToIndex.
    ''' </summary>
    Private Function GetOfIndex(I As Integer, j As Integer) As Integer
        If I - j < 0 Then
            GetOfIndex = (I - j) + 255
        Else
            GetOfIndex = I - j
        End If
    End Function

    ''' <summary>
    ''' Wraps a 1-based position onto the key by subtracting the key length until it fits. With
    ''' length 8, I=10 gives 2. It needs a non-empty key array.
    ''' </summary>
    Private Function VirtPos(i As Long, a() As Integer) As Integer
        If i > UBound(a) Then
            VirtPos = VirtPos(i - UBound(a), a)
        Else
            VirtPos = a(i)
        End If
    End Function

    ''' <summary>
    ''' Fetches the allowed version and the license text for KundenNr and stores the license
    ''' encoded. It also stores the encoded service date in the 'Lizenz' row, which
    ''' Lizenzupdate_pruefen compares against next time. If the version is not allowed or any step
    ''' throws, a fallback text of KundenNr &amp; "0000SW4CS" is stored instead. When property 71092
    ''' is -1, every step also shows a debug dialog.
    ''' </summary>
    Public Sub LizenzUpdate(ByVal KundenNr As String, ByVal Version As String)
        Dim myclient As New WebClient
        Dim LizInfoEncode As String = ""
        Dim LizInfoDecode As String
        Dim szSQL As String
        Dim UrlString As String
        Dim MaxVersion As String
        Dim bDebug As Boolean = False

        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71092)) = -1 Then bDebug = True

        ' KundenNr is put into the path without encoding.
        UrlString = "http://license.example/Webservice.svc/KundenNr=" & KundenNr & "/Anwendung=OLTS"

        ' get_MaxVersion returns "" on any failure. The version check below is then skipped and
        ' the license download is still tried.
        MaxVersion = get_MaxVersion(KundenNr)
        Sagede.Core.Logging.LogManager.GetLogger().Information("OLTS: Nach Abruf Version" & vbCrLf & "Version:" & MaxVersion)
        If bDebug Then
            MsgBox("OLTS: Nach Abruf Version" & vbCrLf & "Serverversion: " & MaxVersion,
                   MsgBoxStyle.Information, "DEBUGMODE Lizenz")
        End If

        Try
            If MaxVersion <> "0" And MaxVersion <> "" Then
                Sagede.Core.Logging.LogManager.GetLogger().Information("OLTS: Prüfung Version")
                If bDebug Then
                    MsgBox("OLTS: Prüfung Version" & vbCrLf & "ClientVersion: " & Version,
                           MsgBoxStyle.Information, "DEBUGMODE Lizenz")
                End If
                ' Versions are read by position: character 1 is the major number, character 3 the
                ' minor and everything from 5 the patch. Client 2.3.15 against server 2.3.20
                ' passes (15 <= 20); 2.4.1 against 2.3.20 fails on the minor number. A two-digit
                ' major number puts a dot at position 3, CInt throws, and the Catch stores the
                ' fallback.
                If CInt(Mid(Version, 1, 1)) = CInt(Mid(MaxVersion, 1, 1)) Then
                    Sagede.Core.Logging.LogManager.GetLogger().Information("OLTS: Nach Prüfung 1")
                    If bDebug Then
                        MsgBox("OLTS: Nach Prüfung 1",
                               MsgBoxStyle.Information, "DEBUGMODE Lizenz")
                    End If
                    If CInt(Mid(Version, 3, 1)) = CInt(Mid(MaxVersion, 3, 1)) Then
                        Sagede.Core.Logging.LogManager.GetLogger().Information("OLTS: Nach Prüfung 2")
                        If bDebug Then
                            MsgBox("OLTS: Nach Prüfung 2",
                                   MsgBoxStyle.Information, "DEBUGMODE Lizenz")
                        End If
                        ' The patch part is compared as a number, so 9 is less than 12, which a
                        ' text comparison would get wrong.
                        If CInt(Mid(Version, 5)) <= CInt(Mid(MaxVersion, 5)) Then
                            Sagede.Core.Logging.LogManager.GetLogger().Information("OLTS: Nach Überprüfung Version")
                            If bDebug Then
                                MsgBox("OLTS: Nach Überprüfung Version",
                                       MsgBoxStyle.Information, "DEBUGMODE Lizenz")
                            End If
                        Else
                            GoTo Nicht_Verfuegbar
                        End If
                    Else
                        GoTo Nicht_Verfuegbar
                    End If

                Else
                    GoTo Nicht_Verfuegbar
                End If
            End If
            Sagede.Core.Logging.LogManager.GetLogger().Information("OLTS: Vor Abruf Lizenzinformationen")
            If bDebug Then
                MsgBox("OLTS: Vor Abruf Lizenzinformationen",
                       MsgBoxStyle.Information, "DEBUGMODE Lizenz")
            End If
            LizInfoEncode = myclient.DownloadString(UrlString)
            Sagede.Core.Logging.LogManager.GetLogger().Information("OLTS: Nach Abruf Lizenzinformationen")
            If bDebug Then
                MsgBox("OLTS: Nach Abruf Lizenzinformationen",
                       MsgBoxStyle.Information, "DEBUGMODE Lizenz")
            End If
            ' Drops the first and last characters of the reply. An empty reply gives Mid a
            ' negative length, which throws into the Catch.
            LizInfoEncode = Mid(LizInfoEncode, 2, Len(LizInfoEncode) - 2)
            ' Despite the variable names, the downloaded text is encoded here before it is stored;
            ' gPruefeBerechtigung and get_Berechtigung decode it.
            LizInfoDecode = EncodeString(LizInfoEncode, "meltedor")
            Sagede.Core.Logging.LogManager.GetLogger().Information("OLTS: Nach verschlüsseln Lizenzinformationen" & vbCrLf & "LizInfo: " & LizInfoDecode)
            If bDebug Then
                MsgBox("OLTS: Nach verschlüsseln Lizenzinformationen",
                       MsgBoxStyle.Information, "DEBUGMODE Lizenz")
            End If
            ' The encoded text can contain an apostrophe, hence ReplaceHochkomma.
            szSQL = "UPDATE KHKGruppen SET Bezeichnung='" & ReplaceHochkomma(ConversionHelper.ToString(LizInfoDecode)) & "' WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Typ=50100 AND Gruppe='Funktionen'"
            CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)

            ' Stores the encoded service date that Lizenzdatum reads back. If get_ServerDate
            ' returned "", an empty value is stored, and Lizenzdatum cannot convert that to a
            ' date.
            szSQL = "UPDATE KHKGruppen SET Bezeichnung='" & ReplaceHochkomma(EncodeString(get_ServerDate(), "meltedor")) & "' WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Typ=50100 AND Gruppe='Lizenz'"
            CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)
            Sagede.Core.Logging.LogManager.GetLogger().Information("OLTS: Nach Update DB")
            If bDebug Then
                MsgBox("OLTS: Nach Update DB",
                       MsgBoxStyle.Information, "DEBUGMODE Lizenz")
            End If

            ' Characters 11 to 13 of the downloaded text decide only which message is shown; the
            ' text was stored either way.
            If Mid(LizInfoEncode, 11, 3) <> "000" Then
                MsgBox("Lizenz erfolgreich abgerufen!", vbOKOnly + vbInformation, "Lizenz")
            Else
                MsgBox("Das Produkt ist nicht lizenziert!", vbOKOnly + vbInformation, "Lizenz")
            End If

        Catch ex As Exception
            ' The fallback decodes to a text ending in "SW4CS". Its permission digits are 0, so
            ' every flag position that exists reads 0. The 'Lizenz' date is not updated here, so
            ' the next check sees the old date and tries again.
            szSQL = "UPDATE KHKGruppen SET Bezeichnung='" & ReplaceHochkomma(EncodeString(ConversionHelper.ToString(KundenNr & "0000SW4CS"), "meltedor")) & "' WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Typ=50100 AND Gruppe='Funktionen'"
            CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)
            Sagede.Core.Logging.LogManager.GetLogger().Error("OLTS: " & ex.Message)
            If bDebug Then
                MsgBox("OLTS: " & ex.Message,
                       MsgBoxStyle.Information, "DEBUGMODE Lizenz")
            End If
            MsgBox("Es ist ein Fehler beim Lizenzabruf aufgetreten!", vbCritical, "Lizenz")
        End Try

        ' Keeps the successful path from running into the Nicht_Verfuegbar label.
        Exit Sub
' Reached only through the GoTo statements for a version that does not match. It stores the same
' fallback as the Catch and leaves the date row unchanged.
Nicht_Verfuegbar:   szSQL = "UPDATE KHKGruppen SET Bezeichnung='" & ReplaceHochkomma(EncodeString(ConversionHelper.ToString(KundenNr & "0000SW4CS"), "meltedor")) & "' WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Typ=50100 AND Gruppe='Funktionen'"
        CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)
        MsgBox("Diese Version ist für Sie nicht verfügbar!" & vbCrLf & "Bitte die bisher verwendete Version installieren!", vbOKOnly + vbCritical, "Lizenz Update")
    End Sub

    ''' <summary>
    ''' Decodes the stored license date and converts it with CDate in the current culture. It throws
    ''' when the row is empty or does not read as a date, and the exception goes up to the caller.
    ''' </summary>
    Private Function Lizenzdatum() As Date
        Dim oDatabase As IGenericConnection = CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection
        Dim oDataLookup As GenericDataLookup = New GenericDataLookup(oDatabase)
        Return CDate(DecodeString(oDataLookup.GetString("Bezeichnung", "KHKGruppen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Typ=50100 AND Gruppe='Lizenz'"), "meltedor"))
    End Function

    ''' <summary>
    ''' get_ServerDate runs first because it sets FehlerTime, which picks the interval: 1 day with
    ''' the service date, 5 days with the NTP fallback. With a stored date 3 days old, a service
    ''' date triggers LizenzUpdate (3 &gt;= 1) but an NTP date does not (3 &lt; 5). If every time
    ''' source fails, CDate("") throws to the caller.
    ''' </summary>
    Public Sub Lizenzupdate_pruefen(ByVal KundenNr As String, ByVal Version As String)
        Dim NTPDate As Date
        NTPDate = CDate(get_ServerDate())
        If FehlerTime = False Then
            If (NTPDate - Lizenzdatum()).Days >= 1 Then
                LizenzUpdate(KundenNr, Version)
            End If
        Else
            If (NTPDate - Lizenzdatum()).Days >= 5 Then
                LizenzUpdate(KundenNr, Version)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Gets today's date as text, first from the license service, otherwise from four public NTP
    ''' hosts tried in turn, keeping the first 10 characters of the NTP result. It returns "" when
    ''' all sources fail, and nothing is thrown. DEFAULT_NTP_SERVER is shared state and stays set to
    ''' the last host tried.
    ''' </summary>
    Public Function get_ServerDate() As String
        Dim myclient As New WebClient
        Dim Datum As String = ""
        Dim UrlString As String = "http://license.example/Webservice.svc/Date"

        Try
            Datum = myclient.DownloadString(UrlString)
            ' Drops the first and last characters of the reply, as the other license service calls
            ' do.
            Datum = Mid(Datum, 2, Len(Datum) - 2)
            ' Set on both paths, so the value always describes the latest call.
            FehlerTime = False
        Catch ex2 As Exception
            FehlerTime = True
            Try
                TimeFromNtpServer.DEFAULT_NTP_SERVER = "time1.google.com"
                Datum = Left(TimeFromNtpServer.GetNetworkTimeLocal, 10)
            Catch ex3 As Exception
                Try
                    TimeFromNtpServer.DEFAULT_NTP_SERVER = "time2.google.com"
                    Datum = Left(TimeFromNtpServer.GetNetworkTimeLocal, 10)
                Catch ex4 As Exception
                    Try
                        TimeFromNtpServer.DEFAULT_NTP_SERVER = "time3.google.com"
                        Datum = Left(TimeFromNtpServer.GetNetworkTimeLocal, 10)
                    Catch ex5 As Exception
                        Try
                            TimeFromNtpServer.DEFAULT_NTP_SERVER = "time4.google.com"
                            Datum = Left(TimeFromNtpServer.GetNetworkTimeLocal, 10)
                        Catch ex6 As Exception

                        End Try
                    End Try
                End Try
            End Try

        End Try

        ' Either the service date, an NTP date or "". Lizenzupdate_pruefen passes it straight to
        ' CDate.
        Return Datum
    End Function

    ''' <summary>
    ''' Returns the allowed version without its first and last characters, or "" when the request
    ''' fails. There is no declared return type, so the result is Object.
    ''' </summary>
    Private Function get_MaxVersion(ByVal KundenNr As String)
        Dim myclient As New WebClient
        Dim sVersion As String = ""
        Dim UrlString As String = "http://license.example/Webservice.svc/KundenNr=" & KundenNr & "/Anwendung=OLTS/Version"

        Try
            sVersion = myclient.DownloadString(UrlString)
            sVersion = Mid(sVersion, 2, Len(sVersion) - 2)
        Catch ex As Exception

        End Try
        Return sVersion
    End Function

    ''' <summary>
    ''' Adds the code of the repeating key character to each character code; a sum above 255 wraps
    ''' by subtracting 255. DecodeString reverses this. EncodeString starts from "", so an empty
    ''' input gives "" rather than Nothing.
    ''' </summary>
    Public Function EncodeString(ByVal strToEncode As String, ByVal strPassword As String) As String
        EncodeString = ""
        Dim I As Long
        Dim ptrArray_Pass() As Integer

        ReDim ptrArray_Pass(Len(strPassword))

        ' vb6_right plus Asc reads the character at position I, the same as Right does in
        ' DecodeString.
        For I = 1 To UBound(ptrArray_Pass)
            ptrArray_Pass(I) = Asc(vb6_right(strPassword, (Len(strPassword) - I) + 1))
        Next

        For I = 1 To Len(strToEncode)
            EncodeString = EncodeString & Chr(addToIndex(Asc(vb6_right(strToEncode, (Len(strToEncode) - I) + 1)), VirtPos(I, ptrArray_Pass)))
        Next
    End Function

    ''' <summary>
    ''' 250+10=260 wraps to 5, and GetOfIndex maps 5-10=-5 back to 250, so the two round-trip.
    ''' </summary>
    Private Function addToIndex(i As Integer, j As Integer) As Integer
        If i + j > 255 Then
            addToIndex = (i + j) - 255
            Exit Function
        End If
        addToIndex = i + j
    End Function

    ''' <summary>
    ''' Builds the last nLaenge characters one at a time, walking back from the end: ("abcd", 2)
    ''' gives "d", then "cd". An nLaenge of 0 gives "". A value greater than the string length makes
    ''' Substring throw.
    ''' </summary>
    Private Function vb6_right(ByVal sString As String, ByVal nLaenge As Integer)
        Dim i As Integer
        Dim StringLaenge As Integer
        Dim hString As String = ""

        StringLaenge = sString.Length

        For i = 1 To nLaenge
            hString = sString.Substring(StringLaenge - i, 1) & hString
        Next

        Return hString

    End Function

    ''' <summary>
    ''' Asks the shop gateway (mode 90) to clear its cache. A success dialog appears only for an
    ''' empty reply or one containing "success"; any other reply or error stays silent.
    ''' </summary>
    Public Sub IDelete_Cache()
        Dim myclient As New WebClient
        Dim dlString As String
        Dim dlResponse As String
        Dim szURL As String

        szURL = GetCredentials()
        If szURL = "" Then Exit Sub

        dlString = szURL & "&mode=90"

        Try
            dlResponse = myclient.DownloadString(dlString)
            If dlResponse = "" Or dlResponse.Contains("success") Then
                MsgBox("Shop-Cache wurde erfolgreich geleert!", vbOKOnly + vbInformation, "Cache")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Calls the shop's REST article endpoint on the property-71091 host, for one article when
    ''' ArticleID is nonzero. User "api" with the property-71090 secret serves as the credentials.
    ''' With bGET False the body is sent using Method and errors are returned as text; with bGET
    ''' True no body is sent and any error gives "". Errors while opening the request stream are not
    ''' caught and reach the caller.
    ''' </summary>
    Public Function NETRequest(dlstring As String, Method As String, Optional ArticleID As Integer = 0, Optional bGET As Boolean = False) As String
        ' ContentLength must count UTF-8 bytes, not characters; "ä" is one character but two
        ' bytes.
        Dim data As Byte() = Encoding.UTF8.GetBytes(dlstring)

        'Webserver auswählen 71091 (MandantProperty)
        Dim antwort As String = ""
        Dim strWebService As String

        If ArticleID = 0 Then
            strWebService = ShopwareConnector._mandant.PropertyManager.GetValue(71091) & "/api/articles"
        Else
            strWebService = ShopwareConnector._mandant.PropertyManager.GetValue(71091) & "/api/articles/" & ArticleID
        End If

        Dim request As HttpWebRequest = CType(WebRequest.Create(strWebService), HttpWebRequest)
        'Shopuser
        request.Credentials = New NetworkCredential("api", Convert.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71090)))
        If bGET = False Then
            request.ContentType = "application/json"
            request.Method = Method
            ' ContentLength has to be set before GetRequestStream is called.
            request.ContentLength = data.Length

            Dim oStream As Stream = request.GetRequestStream()
            oStream.Write(data, 0, data.Length)
            oStream.Close()

            Try
                Dim response As WebResponse = request.GetResponse()
                oStream = response.GetResponseStream()
                Dim reader As New StreamReader(oStream)
                antwort = reader.ReadToEnd()
                reader.Close()
            Catch expt As Exception
                ' Maps status codes found in the exception message: "(500)" becomes the "already
                ' in the shop" text, "(400)" the "faulty JSON" text, and anything else returns the
                ' raw message. Callers receive these in place of a reply body.
                Return If(expt.Message.Contains("(500)"), "Artikel in Shop bereits vorhanden!", If(expt.Message.Contains("(400)"), "Fehlerhafter JSON-String!", expt.Message))

            End Try
        Else
            Try
                Dim response As WebResponse = request.GetResponse()
                Dim oStream As Stream = response.GetResponseStream()
                Dim reader As New StreamReader(oStream)
                antwort = reader.ReadToEnd()
                reader.Close()
            Catch expt As Exception
            End Try
        End If


        Return antwort
    End Function

    ''' <summary>
    ''' Checks one article against the shop. The article number is appended to a fixed local file
    ''' when the shop returns nothing or when its main detail number is a different one. Errors
    ''' while reading the reply are ignored, so such an article is not written.
    ''' </summary>
    Public Sub IGetArticle(ByVal Artikelnummer As String)
        Dim Article As String
        Dim Articleinfo As String
        Dim sPfad As String = "C:\Artikelnummer.txt"
        Dim ArticleID As Integer
        Dim oDatabase As IGenericConnection = CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection
        Dim oDataLookup As GenericDataLookup = New GenericDataLookup(oDatabase)

        ' A missing shop ID reads as 0, and NETRequest then asks for the article list instead of
        ' one article.
        ArticleID = ConversionHelper.ToInt32(oDataLookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel",
                                    "Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & ReplaceHochkomma(Artikelnummer) & "'"))
        Article = NETRequest("", "GET", ArticleID, True)

        If Article = "" Then
            Try
                Dim oFile As System.IO.StreamWriter
                oFile = My.Computer.FileSystem.OpenTextFileWriter(sPfad, True)

                oFile.WriteLine("Artikelnummer: " & Artikelnummer)
                oFile.Close()
            Catch ex As Exception
                MsgBox("Protokoll konnte nicht geöffnet werden!", MsgBoxStyle.Critical, "Öffnen Protokoll")
            End Try
        Else
            Dim js As New JavaScriptSerializer()
            ' JavaScriptSerializer returns nested Dictionary(Of String, Object) values. The
            ' chained lookups below rely on late binding, and a missing key throws into the Catch.
            Dim values As Dictionary(Of String, Object) = js.Deserialize(Of Dictionary(Of String, Object))(Article)
            Dim Number As String
            Try
                Number = values("data")("mainDetail")("number")
                If Number <> Artikelnummer Then
                    Try
                        Dim oFile As System.IO.StreamWriter
                        oFile = My.Computer.FileSystem.OpenTextFileWriter(sPfad, True)

                        oFile.WriteLine("Artikelnummer: " & Artikelnummer)
                        oFile.Close()
                    Catch ex As Exception
                        MsgBox("Protokoll konnte nicht geöffnet werden!", MsgBoxStyle.Critical, "Öffnen Protokoll")
                    End Try

                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uploads one PDF by FTP to host 71010 plus folder 71106, using the credentials in 71011 and
    ''' 71012. The file is read from the local folder 71105 joined with Datei, with backslashes
    ''' turned into slashes. The 1-second pause runs before every upload, so IPDFMultiUpload takes
    ''' at least one second per file. It returns True, or False after an error dialog.
    ''' </summary>
    Public Function IPDFRechnungUpload(ByVal Datei As String) As Boolean
        Threading.Thread.Sleep(1000)
        Dim request As System.Net.FtpWebRequest = CType(WebRequest.Create(New Uri("ftp://" & ShopwareConnector._mandant.PropertyManager.GetValue(71010) & ShopwareConnector._mandant.PropertyManager.GetValue(71106) & Datei)), System.Net.FtpWebRequest)
        request.Method = System.Net.WebRequestMethods.Ftp.UploadFile
        request.Credentials = New System.Net.NetworkCredential(ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71011)), ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71012)))

        Try
            Dim bytes() As Byte = System.IO.File.ReadAllBytes(Replace(CStr(ShopwareConnector._mandant.PropertyManager.GetValue(71105)), "\", "/") & Datei)
            Dim oStream As System.IO.Stream = request.GetRequestStream()
            oStream.Write(bytes, 0, bytes.Length)
            oStream.Close()
            oStream.Dispose()

            ' The upload completes and FTP errors appear only when the response is requested, so
            ' this call is needed even though the response is not read.
            Dim ftpResponse As System.Net.WebResponse = request.GetResponse()
            ftpResponse.Close()

            IPDFRechnungUpload = True
        Catch ex As Exception
            MsgBox("Fehler bei Upload der Datei " & Datei & ".pdf!" & vbCrLf & Err.Description() & vbCrLf & ex.Message, vbOKOnly + vbExclamation, "Fehler Upload PDF-Beleg")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads every ".pdf" in folder 71105 through IPDFRechnungUpload. The extension test is
    ''' case-sensitive, so a file ending in ".PDF" is skipped. Only when all uploads succeed does
    ''' the user get a success message and the offer to delete the local copies.
    ''' </summary>
    Public Function IPDFMultiUpload() As Boolean
        Try
            Dim oDir As New DirectoryInfo(CStr(ShopwareConnector._mandant.PropertyManager.GetValue(71105)))
            Dim files As FileInfo() = oDir.GetFiles()
            Dim result As MsgBoxResult
            Dim bFehler As Boolean = False
            For I = 0 To files.Length - 1
                If files(I).Extension = ".pdf" Then
                    If Not IPDFRechnungUpload(files(I).Name) Then bFehler = True
                End If
            Next
            ' A failed upload has shown its own message; the local files are kept for another try.
            If bFehler Then Return False
            MsgBox("Die Übertragung der Datei(en) war erfolgreich!", vbInformation, "Erfolgreich")

            ' vbDefaultButton2 makes No the default, so pressing Enter keeps the files.
            result = MsgBox("Möchten Sie die Dokumente lokal löschen?", vbQuestion + vbDefaultButton2 + vbYesNo, "Löschen")
            If result = vbYes Then
                For I = 0 To files.Length - 1
                    If files(I).Extension = ".pdf" Then
                        ' The same file list from before the upload is used, so only files that
                        ' were uploaded get deleted. The folder property must end with a
                        ' separator.
                        Kill(ShopwareConnector._mandant.PropertyManager.GetValue(71105) & files(I).Name)
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Fehler")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends one ERP customer to the shop. It acts only when the account's custom web shop flag is
    ''' set, the account number is not empty and a row exists in the shop customer table. A
    ''' customerid of 0 creates the customer, using Zahlungsart or 5 when that is 0; otherwise the
    ''' customer is updated with the payment type stored in the row, and the parameter is ignored.
    ''' </summary>
    Public Sub IKunden(ByVal Adresse As Integer, Optional ByVal pKto As String = "", Optional ByVal Zahlungsart As Integer = 5)
        Dim oDatabase As IGenericConnection = CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection
        Dim oDataLookup As GenericDataLookup = New GenericDataLookup(oDatabase)
        Dim Kto As String

        If pKto = "" Then
            ' Without pKto the account is looked up by Adresse. If several accounts share that
            ' address, the lookup decides which one is used.
            Kto = ConversionHelper.ToString(oDataLookup.GetString("Kto", "KHKKontokorrent", "Mandant=" & ShopwareConnector._mandant.Id & " AND Adresse=" & Adresse & ""))
        Else
            Kto = pKto
        End If

        Dim USER_jaldetoWebshopKunde As Boolean = ConversionHelper.ToBoolean(oDataLookup.GetString("USER_jaldetoWebshopKunde", "KHKKontokorrent", "Mandant=" & ShopwareConnector._mandant.Id & " AND Adresse=" & Adresse & " AND Kto='" & ReplaceHochkomma(Kto) & "'"))
        If USER_jaldetoWebshopKunde = True Then
            If Kto <> "" Then
                Dim szSQL As String
                Dim rsInfo As IGenericRecordset

                szSQL = "SELECT Kto,customerid,Zahlungsart FROM jaldetoWebshopKunden WHERE Kto='" & ReplaceHochkomma(Kto) & "' AND Mandant=" & ShopwareConnector._mandant.Id & ""
                rsInfo = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
                rsInfo.Open(szSQL)

                If Not rsInfo.EOF Then
                    ' A customerid of 0 means the customer is not yet in the shop.
                    If ConversionHelper.ToInt32(rsInfo("customerid")) = 0 Then
                        If ConversionHelper.ToInt32(Zahlungsart) <> 0 Then
                            CreateKunde.ICreateKunde(Kto, Adresse, ConversionHelper.ToInt32(Zahlungsart))
                        Else
                            CreateKunde.ICreateKunde(Kto, Adresse, 5)
                        End If
                    Else
                        UpdateKunden.IUpdateKunde(Kto, Adresse, ConversionHelper.ToInt32(rsInfo("customerid")), ConversionHelper.ToInt32(rsInfo("Zahlungsart")))
                    End If
                End If
                rsInfo.Close()
                rsInfo = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decodes the stored license into the same flags as gPruefeBerechtigung, but with no refresh,
    ''' no dialog and no result. On an empty value, an unknown suffix or any error it returns early
    ''' and leaves the flags as they were. The character positions must stay in step with
    ''' gPruefeBerechtigung.
    ''' </summary>
    Public Sub get_Berechtigung()
        Dim iBerechtigungen As Integer
        Dim sBerechtigungsString As String  'Berechtigungen des Benutzers in einem String auf 0 und 1 aufgeschlüsselt.
        Dim Funktionen As String
        Dim oDatabase As IGenericConnection = CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection
        Dim oDataLookup As GenericDataLookup = New GenericDataLookup(oDatabase)

        Try
            Funktionen = ConversionHelper.ToString(oDataLookup.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & ShopwareConnector._mandant.Id & " AND Typ = 50100 AND Gruppe = 'Funktionen'"))

            ' No stored license means no change to the flags.
            If Funktionen = "" Then Exit Sub

            Funktionen = DecodeString(Funktionen, "meltedor")

            If Left(Funktionen, 4) = "Demo" Then
                ShopwareConnector.bSubshops = CInt(Mid(Funktionen, 16, 1))
            Else
                ShopwareConnector.bSubshops = CInt(Mid(Funktionen, 10, 1))
            End If

            ' Same suffix layout as in gPruefeBerechtigung: the three digits sit just in front of
            ' the 3-, 5- or 6-character suffix.
            If Right(Funktionen, 3) = "SW4" Then
                iBerechtigungen = CInt(Mid(Funktionen, Len(Funktionen) - 5, 3))
            ElseIf Right(Funktionen, 5) = "SW4CS" Then
                iBerechtigungen = CInt(Mid(Funktionen, Len(Funktionen) - 7, 3))
            ElseIf Right(Funktionen, 6) = "SW4CSK" Then
                iBerechtigungen = CInt(Mid(Funktionen, Len(Funktionen) - 8, 3))
            Else
                ' An unknown suffix exits without a dialog, unlike gPruefeBerechtigung.
                Exit Sub
            End If

            ' Bits are read from the left, so as in gPruefeBerechtigung the number must have the
            ' bit length its suffix expects.
            sBerechtigungsString = Dez2Bin(iBerechtigungen)
            If Right(Funktionen, 6) = "SW4CSK" Then
                ShopwareConnector.bBestellstatus = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 8, 1))
                ShopwareConnector.bDubletten = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 7, 1))
                ShopwareConnector.bLager = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 6, 1))
                ShopwareConnector.bLFRG = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 5, 1))
                ShopwareConnector.bShopware4 = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 4, 1))
                ShopwareConnector.bCrossSelling = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 3, 1))
                ShopwareConnector.bKundenmanagement = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 2, 1))
                ShopwareConnector.bWebshop = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 1, 1))
            ElseIf Right(Funktionen, 5) = "SW4CS" Then
                ShopwareConnector.bBestellstatus = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 7, 1))
                ShopwareConnector.bDubletten = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 6, 1))
                ShopwareConnector.bLager = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 5, 1))
                ShopwareConnector.bLFRG = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 4, 1))
                ShopwareConnector.bShopware4 = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 3, 1))
                ShopwareConnector.bCrossSelling = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 2, 1))
                ShopwareConnector.bWebshop = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 1, 1))
            Else
                ShopwareConnector.bBestellstatus = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 6, 1))
                ShopwareConnector.bDubletten = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 5, 1))
                ShopwareConnector.bLager = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 4, 1))
                ShopwareConnector.bLFRG = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 3, 1))
                ShopwareConnector.bShopware4 = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 2, 1))
                ShopwareConnector.bWebshop = ConversionHelper.ToInt32(Mid(sBerechtigungsString, 1, 1))
                ShopwareConnector.bCrossSelling = 0
            End If

        Catch
            ' A decode or conversion error also leaves the earlier flag values untouched.
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Uploads one image by FTP to host 71010 plus folder 71016, using the credentials in 71011 and
    ''' 71012. The source is DateiPfad, or folder 71007 joined with Datei when DateiPfad is empty.
    ''' With bService an error is logged; otherwise it is shown in a dialog. Either way False comes
    ''' back.
    ''' </summary>
    Public Function IBildUpload(ByVal Datei As String, ByVal DateiPfad As String, Optional ByVal Kat As Boolean = False, Optional ByVal bService As Boolean = False) As Boolean
        Dim request As System.Net.FtpWebRequest = CType(WebRequest.Create(New Uri("ftp://" & ShopwareConnector._mandant.PropertyManager.GetValue(71010) & ShopwareConnector._mandant.PropertyManager.GetValue(71016) & Datei)), System.Net.FtpWebRequest)
        request.Method = System.Net.WebRequestMethods.Ftp.UploadFile
        request.Credentials = New System.Net.NetworkCredential(ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71011)), ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71012)))
        ' A value of 0 in property 71117 selects passive FTP; any other value selects active mode.
        If ShopwareConnector._mandant.PropertyManager.GetValue(71117) = 0 Then
            request.UsePassive = True
        Else
            request.UsePassive = False
        End If

        Try
            Dim bytes() As Byte
            ' An empty DateiPfad means Datei is a bare name inside the configured image folder.
            If DateiPfad = "" Then
                bytes = System.IO.File.ReadAllBytes(Replace(CStr(ShopwareConnector._mandant.PropertyManager.GetValue(71007)), "\", "/") & Datei)
            Else
                bytes = System.IO.File.ReadAllBytes(Replace(DateiPfad, "\", "/"))
            End If
            Dim oStream As System.IO.Stream = request.GetRequestStream()
            oStream.Write(bytes, 0, bytes.Length)
            oStream.Close()
            oStream.Dispose()

            Dim ftpResponse As System.Net.WebResponse = request.GetResponse()
            ftpResponse.Close()

            Logger.LogInformation("Bildupload: " & Datei & " erfolgreich")

            IBildUpload = True
        Catch ex As Exception
            ' Service runs have no user to answer a dialog, so the error goes only to the logger.
            If Not bService Then
                MsgBox("Fehler bei Upload der Datei " & Datei & "!" & vbCrLf & Err.Description() & vbCrLf & ex.Message, vbOKOnly + vbExclamation, "Fehler Bilder")
            Else
                Logger.LogError(ex.Message)
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same upload as IBildUpload and to the same target folder 71016, but the default local folder
    ''' is 71008. Errors always raise a dialog.
    ''' </summary>
    Public Function IDownloadUpload(ByVal Datei As String, ByVal DateiPfad As String, Optional ByVal Kat As Boolean = False) As Boolean
        Dim request As System.Net.FtpWebRequest = CType(WebRequest.Create(New Uri("ftp://" & ShopwareConnector._mandant.PropertyManager.GetValue(71010) & ShopwareConnector._mandant.PropertyManager.GetValue(71016) & Datei)), System.Net.FtpWebRequest)
        request.Method = System.Net.WebRequestMethods.Ftp.UploadFile

        request.Credentials = New System.Net.NetworkCredential(ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71011)), ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71012)))
        If ShopwareConnector._mandant.PropertyManager.GetValue(71117) = 0 Then
            request.UsePassive = True
        Else
            request.UsePassive = False
        End If

        Try
            Dim bytes() As Byte
            If DateiPfad = "" Then
                bytes = System.IO.File.ReadAllBytes(Replace(CStr(ShopwareConnector._mandant.PropertyManager.GetValue(71008)), "\", "/") & Datei)
            Else
                bytes = System.IO.File.ReadAllBytes(Replace(DateiPfad, "\", "/"))
            End If
            Dim oStream As System.IO.Stream = request.GetRequestStream()
            oStream.Write(bytes, 0, bytes.Length)
            oStream.Close()
            oStream.Dispose()

            Dim ftpResponse As System.Net.WebResponse = request.GetResponse()
            ftpResponse.Close()

            IDownloadUpload = True
        Catch ex As Exception
            MsgBox("Fehler bei Upload der Datei " & Datei & "!" & vbCrLf & Err.Description() & vbCrLf & ex.Message, vbOKOnly + vbExclamation, "Fehler Downloads")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads a file from DateiPfad to host 71010 plus folder 71121 and shows a success dialog.
    ''' UsePassive is not set here, so the FtpWebRequest default (passive) applies, whatever
    ''' property 71117 says.
    ''' </summary>
    Public Function IAPIUpload(ByVal Datei As String, ByVal DateiPfad As String) As Boolean
        Dim request As System.Net.FtpWebRequest = CType(WebRequest.Create(New Uri("ftp://" & ShopwareConnector._mandant.PropertyManager.GetValue(71010) & ShopwareConnector._mandant.PropertyManager.GetValue(71121) & Datei)), System.Net.FtpWebRequest)
        request.Method = System.Net.WebRequestMethods.Ftp.UploadFile

        request.Credentials = New System.Net.NetworkCredential(ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71011)), ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71012)))

        Try
            Dim bytes() As Byte
            bytes = System.IO.File.ReadAllBytes(Replace(DateiPfad, "\", "/"))
            Dim oStream As System.IO.Stream = request.GetRequestStream()
            oStream.Write(bytes, 0, bytes.Length)
            oStream.Close()
            oStream.Dispose()

            Dim ftpResponse As System.Net.WebResponse = request.GetResponse()

            MsgBox("Die API-Datei wurde erfolgreich übertragen!", vbInformation, "API-Datei")

            IAPIUpload = True
        Catch ex As Exception
            MsgBox("Fehler bei Upload der Datei " & Datei & "!" & vbCrLf & Err.Description() & vbCrLf & ex.Message, vbOKOnly + vbExclamation, "Fehler meltedor_api.php")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the Abverkauf flag of the article in one web shop. The return type is not declared, so
    ''' the Boolean comes back as Object.
    ''' </summary>
    Public Function LookupAbverkauf(ByVal sArtikelnummer As String, ByVal iWebshopID As Integer)
        Dim oDatabase As IGenericConnection = CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection
        Dim oDataLookup As GenericDataLookup = New GenericDataLookup(oDatabase)
        Return ConversionHelper.ToBoolean(oDataLookup.GetBoolean("Abverkauf", "jaldetoWebshopArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & ReplaceHochkomma(sArtikelnummer) & "' AND WebshopID=" & iWebshopID & ""))
    End Function

    ''' <summary>
    ''' Copies up to 20 custom article fields into the shop article row of one web shop. The field
    ''' table gives each field a 1-based slot (attribut); for combobox fields the stored key is
    ''' replaced by its description. Slots 1 and 2 go to Freitextfeld1 and Freitextfeld2, slots 3 to
    ''' 20 to Attr3 to Attr20, all in one UPDATE. A slot outside 1 to 20 makes the array index
    ''' throw.
    ''' </summary>
    Public Sub IUpdateUSERAttr(ByVal sArtikel As String, ByVal iWebshopID As Integer)
        ' 20 rows (0 to 19) by 2 columns: the field name and the value for each slot.
        Dim aAttr(19, 1) As String  'aAttr(n,0)=USER_Feld; aAttr(n,1)=Value
        Dim iCount As Integer       'Counter
        Dim szSQL As String
        Dim rs As GenericRecordset
        Dim iIndex As Integer
        Dim iAttr As Integer
        Dim sAttributes As String = ""
        Dim bCombobox As Boolean = False
        Dim oDatabase As IGenericConnection = CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection
        Dim oDataLookup As GenericDataLookup = New GenericDataLookup(oDatabase)
        Dim ID As String
        Dim PropertyValue As String

        szSQL = "SELECT attribut,USER_Feld FROM jaldetoWebshopUserFelder WHERE Type=2"
        rs = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs.Open(szSQL)
        Do Until rs.EOF
            bCombobox = False
            aAttr(CInt(rs("attribut") - 1), 0) = ConversionHelper.ToString(rs("USER_Feld"))

            ' The field name from the table is used directly as the column name to read from the
            ' article master.
            aAttr(CInt(rs("attribut") - 1), 1) = ConversionHelper.ToString(oDataLookup.GetString(rs("USER_Feld"), "KHKArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & ReplaceHochkomma(sArtikel) & "'"))

            'Prüfen, ob Feld des Artikels mit Combobox verknüpft ist
            PropertyValue = ConversionHelper.ToString(oDataLookup.GetString("ComboBoxSource", "USysClassFields", "Field='" & ReplaceHochkomma(ConversionHelper.ToString(rs("USER_Feld"))) & "' AND ComboBoxMode=2"))
            ' A ComboBoxMode 2 source means the article stores a group key, not display text.
            If PropertyValue <> "" Then
                bCombobox = True
            End If

            If bCombobox = True Then
                ' The source's ID is the group Typ, so the key stored in the row is replaced by
                ' that group's Bezeichnung.
                ID = ConversionHelper.ToString(oDataLookup.GetString("ID", "USysUserdefinedGroups", "Property='" & ReplaceHochkomma(PropertyValue) & "'"))
                aAttr(CInt(rs("attribut") - 1), 1) = ConversionHelper.ToString(oDataLookup.GetString("Bezeichnung", "KHKGruppen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Typ=" & ID & " AND Gruppe='" & ReplaceHochkomma(aAttr(CInt(rs("attribut") - 1), 1)) & "'"))
            End If

            rs.MoveNext()
        Loop
        rs.Close()
        rs = Nothing

        iCount = 0
        iIndex = 0

        ' Walks all 20 slots. A slot with no field name is skipped, but a field with an empty
        ' value is still written as ''.
        Do
            If ConversionHelper.ToString(aAttr(iIndex, 0)) <> "" Then
                If sAttributes = "" Then
                    ' Index 0 becomes Freitextfeld1 and index 4 becomes Attr5, so the column
                    ' number is always the slot number.
                    If iIndex < 2 Then
                        sAttributes = "Freitextfeld" & iIndex + 1 & "='" & ReplaceHochkomma(ConversionHelper.ToString(aAttr(iIndex, 1))) & "'"
                    Else
                        sAttributes = "Attr" & iIndex + 1 & "='" & ReplaceHochkomma(ConversionHelper.ToString(aAttr(iIndex, 1))) & "'"
                    End If
                Else
                    If iIndex < 2 Then
                        sAttributes = sAttributes & ",Freitextfeld" & iIndex + 1 & "='" & ReplaceHochkomma(ConversionHelper.ToString(aAttr(iIndex, 1))) & "'"
                    Else
                        sAttributes = sAttributes & ",Attr" & iIndex + 1 & "='" & ReplaceHochkomma(ConversionHelper.ToString(aAttr(iIndex, 1))) & "'"
                    End If
                End If
            End If
            iIndex = iIndex + 1
        Loop While iIndex <= 19

        ' Runs the UPDATE only when at least one slot is mapped.
        If sAttributes <> "" Then
            szSQL = "UPDATE jaldetoWebshopArtikel SET " & sAttributes & " WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & ReplaceHochkomma(sArtikel) & "'"
            CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(szSQL)
        End If
    End Sub

    ''' <summary>
    ''' Deletes an article and all its variants in the shop. It reads the article through the
    ''' gateway, collects the main number and then every detail's number, and sends one mode-101
    ''' delete per number. A failed delete is skipped and the next one is tried. The first download
    ''' is outside any Try, so its errors reach the caller.
    ''' </summary>
    Public Sub IDeleteVarianten(ByVal sOrdernumber As String, ByVal iWebshopID As Integer)
        Dim myclient As New WebClient
        Dim dlString As String
        Dim dlResponse As String
        Dim szURL As String
        Dim iArticleID As Integer
        Dim iCount As Integer
        Dim aIDs() As String
        Dim DetailCnt As Integer
        Dim jd As Integer = 0
        Dim oDatabase As IGenericConnection = CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection
        Dim oDataLookup As GenericDataLookup = New GenericDataLookup(oDatabase)
        iArticleID = ConversionHelper.ToInt32(oDataLookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & ReplaceHochkomma(sOrdernumber) & "'"))

        szURL = GetCredentials()
        If szURL = "" Then Exit Sub

        dlString = szURL & "&mode=20&section=articles/" & iArticleID & ""
        dlResponse = myclient.DownloadString(dlString)

        Dim data As XmlDocument = New XmlDocument()
        Dim root As XmlElement = data.CreateElement("RootNode")

        Try
            ' JSON is turned into XML under RootNode. A JSON array becomes repeated elements, so
            ' SelectNodes("details") returns one node per variant.
            data = JsonConvert.DeserializeXmlNode(dlResponse, "RootNode")

            Dim mainNode As XmlNode = data.SelectSingleNode("RootNode").Item("data")
            DetailCnt = mainNode.SelectNodes("details").Count

            Dim varNode As XmlNode = data.SelectSingleNode("RootNode").Item("data").Item("details")
            Dim Details As XmlNodeList = mainNode.SelectNodes("details")

            ' ReDim Preserve grows the array one slot at a time. For main number A100 with details
            ' A100.1 and A100.2 the list becomes A100, A100.1, A100.2, so three deletes are sent.
            ReDim Preserve aIDs(jd)
            aIDs(jd) = sOrdernumber
            jd = 1
            For Each varNode In Details
                ReDim Preserve aIDs(jd)
                aIDs(jd) = ConversionHelper.ToString(varNode.Item("number").InnerText)
                jd += 1
            Next

            jd = 0
            ' Stops after the last index, because Length is one more than the last index.
            Do Until jd = aIDs.Length
                dlString = szURL & "&mode=101&ordernumber=" & aIDs(jd) & ""
                Try
                    dlResponse = myclient.DownloadString(dlString)
                Catch ex2 As Exception
                End Try
                jd = jd + 1
            Loop

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends one mode-101 delete through the gateway. True means only that the request returned
    ''' without an exception; the reply text is not checked. False means missing credentials or a
    ''' failed request.
    ''' </summary>
    Public Function IDeleteVariante(ByVal sOrdernumber As String, ByVal iWebshopID As Integer) As Boolean
        Dim myclient As New WebClient

        Try
            Dim dlString As String
            Dim dlResponse As String
            Dim szURL As String
            szURL = GetCredentials()
            If szURL = "" Then Return False

            dlString = szURL & "&mode=101&ordernumber=" & sOrdernumber & ""
            Try
                dlResponse = myclient.DownloadString(dlString)
                Return True
            Catch Exc As Exception
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds up the disposable quantity of one article variant: sales entries (Type 0) up to
    ''' dDatumVK, purchase entries (Type 1) up to dDatumEK when property 71135 is above -2, and
    ''' production types 70, 80, 81 and 90 up to dDatumProd. The stock in warehouses marked as
    ''' disposable is added on top. Quantities are summed as stored with their signs: -5 sales, +10
    ''' purchase, 0 production and 20 stock give 25.
    ''' </summary>
    Public Function getDispoBestand(ByVal sArtikelnummer As String, ByVal iAuspraegungID As Integer, ByVal dDatumVK As Date, ByVal dDatumEK As Date, ByVal dDatumProd As Date) As Decimal
        Dim Dispomenge As Decimal
        Dim Bestand As Decimal = 0
        Dim szSQL As String
        Dim rs As IGenericRecordset

        ' The date is inserted as text in the client's format and parsed by CONVERT with the
        ' server's settings, so both must read dates the same way.
        szSQL = "SELECT ISNULL(SUM(KHKDispoArtikel.Menge),0) as Dispomenge FROM KHKDispoArtikel WHERE KHKDispoArtikel.Mandant=" & ShopwareConnector._mandant.Id & " AND KHKDispoArtikel.Artikelnummer='" & ReplaceHochkomma(sArtikelnummer) & "' AND KHKDispoArtikel.AuspraegungID=" & iAuspraegungID & " AND KHKDispoArtikel.Type=0 AND Liefertermin<=CONVERT(datetime,'" & dDatumVK & "')"
        rs = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs.Open(szSQL)
        If Not rs.EOF Then
            Dispomenge = ConversionHelper.ToDecimal(rs("Dispomenge"))
        Else
            Dispomenge = 0
        End If
        rs.Close()

        ' A property value of -2 or below leaves purchase orders out of the sum.
        If ShopwareConnector._mandant.PropertyManager.GetValue(71135) > -2 Then
            szSQL = "SELECT ISNULL(SUM(KHKDispoArtikel.Menge),0) as Dispomenge FROM KHKDispoArtikel WHERE KHKDispoArtikel.Mandant=" & ShopwareConnector._mandant.Id & " AND KHKDispoArtikel.Artikelnummer='" & ReplaceHochkomma(sArtikelnummer) & "' AND KHKDispoArtikel.AuspraegungID=" & iAuspraegungID & " AND KHKDispoArtikel.Type=1 AND Liefertermin<=CONVERT(datetime,'" & dDatumEK & "')"
            rs = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
            rs.Open(szSQL)
            If Not rs.EOF Then
                Dispomenge = Dispomenge + ConversionHelper.ToDecimal(rs("Dispomenge"))
            End If
            rs.Close()
        End If

        szSQL = "SELECT ISNULL(SUM(KHKDispoArtikel.Menge),0) as Dispomenge FROM KHKDispoArtikel WHERE KHKDispoArtikel.Mandant=" & ShopwareConnector._mandant.Id & " AND KHKDispoArtikel.Artikelnummer='" & ReplaceHochkomma(sArtikelnummer) & "' AND KHKDispoArtikel.AuspraegungID=" & iAuspraegungID & " AND (KHKDispoArtikel.Type=70 OR KHKDispoArtikel.Type=80 OR KHKDispoArtikel.Type=81 OR KHKDispoArtikel.Type=90) AND Liefertermin<=CONVERT(datetime,'" & dDatumProd & "')"
        rs = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs.Open(szSQL)
        If Not rs.EOF Then
            Dispomenge = Dispomenge + ConversionHelper.ToDecimal(rs("Dispomenge"))
        End If
        rs.Close()

        ' Unlike the dispo queries, this SUM has no ISNULL, so when no place matches, the single
        ' row holds NULL and goes to ConversionHelper.ToDecimal as such.
        szSQL = "SELECT SUM(B.Bestand) AS Bestand FROM KHKLagerplatzbestaende B INNER JOIN KHKLagerplaetze P ON B.PlatzID=P.PLatzID AND B.Mandant=P.Mandant INNER JOIN KHKLagerorte O ON O.Lagerkennung=P.Lagerkennung AND O.Mandant=P.Mandant WHERE P.Mandant=" & ShopwareConnector._mandant.Id & " AND B.AuspraegungID=" & iAuspraegungID & " AND B.Artikelnummer='" & ReplaceHochkomma(sArtikelnummer) & "' AND O.IstDispolager=-1"
        rs = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs.Open(szSQL)
        If Not rs.EOF Then Bestand = ConversionHelper.ToDecimal(rs("Bestand"))
        rs.Close()

        Dispomenge = Dispomenge + Bestand

        getDispoBestand = Dispomenge
    End Function

    ''' <summary>
    ''' Appends one "event | time | message" line to sPath and ignores any error, so service logging
    ''' never stops the caller.
    ''' </summary>
    Public Sub WriteServiceLog(ByVal sPath As String, ByVal sEvent As String, ByVal sMessage As String)
        Try
            Dim oFile As New System.IO.StreamWriter(sPath, True)
            oFile.WriteLine(sEvent & " | " & Date.Now & " | " & sMessage)
            oFile.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Compares the ERP stock of an article or variant with the shop's inStock value and logs any
    ''' difference to the daily stock log. A variant is addressed by "Artikelnummer_AuspraegungID"
    ''' with useNumberAsId, and a main article by its shop ID. A failed fetch is logged with shop
    ''' stock 0 and mode 0.
    ''' </summary>
    Public Sub VergleichLagerbestand(ByVal sArtikelnummer As String, ByVal iAuspraegungID As Integer, ByVal iArticleID As Integer, ByVal dLagerbestand As Decimal)
        Dim myclient As New WebClient
        Dim dlString As String
        Dim dlResponse As String
        Dim szURL As String
        Dim dLagerbestandShop As Decimal

        Try
            szURL = GetCredentials()

            If iAuspraegungID > 0 Then
                dlString = szURL & "&mode=20&section=variants/" & sArtikelnummer & "_" & iAuspraegungID & "?useNumberAsId=true"
                ' The number is changed so the log shows the variant number the shop uses.
                sArtikelnummer = sArtikelnummer & "_" & iAuspraegungID
            Else
                dlString = szURL & "&mode=20&section=articles/" & iArticleID & ""
            End If

            Try
                dlResponse = myclient.DownloadString(dlString)

                Dim js As New JavaScriptSerializer()
                Dim values As Dictionary(Of String, Object) = js.Deserialize(Of Dictionary(Of String, Object))(dlResponse)

                If iAuspraegungID > 0 Then
                    dLagerbestandShop = ConversionHelper.ToDecimal(values("data")("inStock"))
                Else
                    dLagerbestandShop = ConversionHelper.ToDecimal(values("data")("mainDetail")("inStock"))
                End If

                ' The ERP stock is truncated toward zero before the comparison: 7.9 becomes 7 and
                ' matches a shop value of 7, so nothing is logged.
                dLagerbestand = Fix(dLagerbestand)
                If dLagerbestand <> dLagerbestandShop Then
                    WriteServiceTagesLog(sArtikelnummer, dLagerbestand, dLagerbestandShop, 1)
                End If

            Catch ex As Exception
                WriteServiceTagesLog(sArtikelnummer, dLagerbestand, 0, 0)
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line to a log named from today's date with its dots removed, so each calendar
    ''' day gets its own file in the property-71067 folder. Mode 0 adds the note that the shop stock
    ''' could not be fetched. Errors are ignored.
    ''' </summary>
    Private Sub WriteServiceTagesLog(ByVal sArtikelnummer As String, ByVal dLagerbestandSage As Decimal, ByVal dLagerbestandShop As Decimal, Optional iMode As Integer = 0)
        Try
            Dim oFile As New System.IO.StreamWriter(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & "ShopwareLagerprotokoll" & Replace(Date.Now.Date, ".", "") & ".log", True)

            If iMode > 0 Then
                oFile.WriteLine(Date.Now & " | " & sArtikelnummer & " | Lagerbestand-Sage: " & dLagerbestandSage & " | Lagerbestand-Shop: " & dLagerbestandShop)
            Else
                oFile.WriteLine(Date.Now & " | " & sArtikelnummer & " | Lagerbestand-Sage: " & dLagerbestandSage & " | Lagerbestand-Shop: " & dLagerbestandShop & " | Bestand des Shops konnte nicht abgerufen werden!")
            End If

            oFile.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs one statement with the values as parameters @p0, @p1, ...
    ''' </summary>
    Public Sub ExecuteSQL(ByVal sSQL As String, ByVal ParamArray aValues() As Object)
        ' Each value is bound as parameter p0, p1 and so on, with its type taken from the runtime
        ' value. Nothing uses Object, because the ?. call yields Nothing. For example, ("UPDATE T
        ' SET A=@p0 WHERE B=@p1", 5, "x") binds an Int32 5 and a String "x". The placeholders in
        ' sSQL must match the number of values.
        Dim oCommand As IGenericCommand = ShopwareConnector._mandant.MainDevice.GenericConnection.CreateSqlStringCommand(sSQL)
        For iIndex As Integer = 0 To aValues.Length - 1
            oCommand.AppendInParameter("p" & iIndex, If(aValues(iIndex)?.GetType(), GetType(Object)), aValues(iIndex))
        Next
        oCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Reads the "data" part of a shop list (mode 20, section e.g. manufacturers); an empty list has none.
    ''' </summary>
    Public Function GetShopData(ByVal sUrlCredentials As String, ByVal sSection As String) As Object
        ' Downloads mode 20 for the section, deserializes it and returns its "data" entry. A
        ' missing or null entry becomes an empty ArrayList, so callers can loop over the result
        ' without a Nothing check. Network and JSON errors are not caught. sUrlCredentials is
        ' expected to be a GetCredentials result.
        Return If(JsonItem(New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(New WebClient().DownloadString(sUrlCredentials & "&mode=20&section=" & sSection)), "data"), New ArrayList)
    End Function

    ''' <summary>
    ''' A key the shop left out reads as Nothing.
    ''' </summary>
    Public Function JsonItem(ByVal dictJson As Dictionary(Of String, Object), ByVal sKey As String) As Object
        ' ContainsKey avoids a KeyNotFoundException. A key that is present but holds JSON null
        ' also gives Nothing, so callers see both cases the same way.
        Return If(dictJson.ContainsKey(sKey), dictJson(sKey), Nothing)
    End Function

End Module
