' Support dialog (Meltedor.Support): driven as the user does, on a form opened after CreateObject + InitMandant as the host does.
' The gateway stand-in knows shop version 5.4.6 and interface version 5.3.0; the form runs with interface 5.2.1.
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Meltedor.Support

Public Class SupportTests
    Shared ReadOnly Mandant As Sagede.OfficeLine.Engine.Mandant = FreshMandant("support_tests")
    Shared ReadOnly Sink As String = If(Environment.GetEnvironmentVariable("MAIL_SINK_DIR"), "/tmp/mail-sink")

    Private Shared Function Open() As frmSupportForm
        ' Settings are posted before every form, since one test changes interfaceVersion.
        Admin("/admin/settings", "{""shopVersion"":""5.4.6"",""interfaceVersion"":""5.3.0""}")
        ' InitMandant runs as the host runs it, before the form opens.
        CreateObject("Meltedor.Support.MeltedorSupport").InitMandant(New Sagede.OfficeLine.Interop71.Mandant(Mandant), 0)
        ' The form claims interface 5.2.1, older than the 5.3.0 the gateway announces.
        Dim form As New frmSupportForm With {.Mode = 1, .momentaneSchnittstellenVersion = "5.2.1"}
        form.Show()
        Return form
    End Function

    Private Shared Function Find(form As Form, name As String) As Control
        ' Searches child controls recursively and takes the first match; a missing name raises an
        ' index error.
        Return form.Controls.Find(name, True)(0)
    End Function

    ' Fills the contact and error fields (one left empty), clicks "melden"; gives the boxes seen and the mails that arrived.
    Private Shared Function Report(form As Form, Optional leaveEmpty As String = "") As Tuple(Of List(Of String), String())
        For Each name In {"txtFirma", "txtName", "txtRufnummer", "txtMail", "txtFWann", "txtFAktion"}
            Find(form, name).Text = If(name = leaveEmpty, "", "Eingabe " & name)
        Next
        ' Mails already in the sink are noted, so only the ones this click sends are returned.
        Dim before = IO.Directory.GetFiles(Sink, "*.eml")
        Using dialogs As New Dialogs
            ' PerformClick runs the handler at once, while the Dialogs instance closes and records
            ' the boxes it opens.
            DirectCast(Find(form, "cmdMelden"), Button).PerformClick()
            Return Tuple.Create(dialogs.Seen, IO.Directory.GetFiles(Sink, "*.eml").Except(before).ToArray())
        End Using
    End Function

    <Fact>
    Public Sub EmptyRequiredFieldIsMarkedAndNothingSent()
        Using form = Open()
            Dim result = Report(form, "txtRufnummer")
            Assert.Equal({"Bitte beachten Sie dass alle Pflichfelder gefüllt sein müssen!"}, result.Item1)
            ' The empty required field is coloured LightCoral.
            Assert.Equal(Color.LightCoral, Find(form, "txtRufnummer").BackColor)
            Assert.Empty(result.Item2)
        End Using
    End Sub

    <Fact>
    Public Sub ReportWithAttachmentReachesTheSink()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "support-log.txt")
        IO.File.WriteAllText(file, "Protokoll der Übertragung")
        Using form = Open()
            DirectCast(Find(form, "cboFAnhaenge"), ComboBox).Items.Add(file)
            Dim result = Report(form)
            Assert.Equal({"Der Fall wurde erfolgreich gemeldet!"}, result.Item1)
            Dim mail = IO.File.ReadAllText(Assert.Single(result.Item2))
            ' Each base64 MIME part between a blank line and the next boundary is decoded as
            ' UTF-8: first the HTML body, then the attachment.
            Dim parts = Regex.Matches(mail, "\r\n\r\n([A-Za-z0-9+/=\r\n]+)\r\n--").Cast(Of Match).Select(Function(m) System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value))).ToArray()
            Assert.Contains("To: shopware@supportvendor.example", mail)
            Assert.Contains("content-type: text/html", mail)
            Assert.Contains("<td>Shopware:</td><td>5.4.6</td>", parts(0))
            Assert.Contains("<td>GrundlagenShopware: </td><td>-5</td>", parts(0))
            Assert.Contains("<td>Eingabe txtFirma</td>", parts(0))
            Assert.Contains("filename=support-log.txt", mail)
            Assert.Equal("Protokoll der Übertragung", parts(1))
        End Using
    End Sub

    <Fact>
    Public Sub ShowsShopVersionAndMarksOlderInterface()
        Using form = Open()
            Assert.Equal("5.4.6", Find(form, "lblSNr1").Text)
            ' 5.2.1 is older than 5.3.0, so the interface label turns red and the newest-version
            ' hint shows.
            Assert.Equal(Color.Red, Find(form, "lblSNr3").ForeColor)
            Assert.True(Find(form, "lblNeusteVersion").Visible)
        End Using

        ' Without an answer from the version check the form still opens, and nothing is marked.
        Admin("/admin/settings", "{""interfaceVersion"":""""}")
        ' Built directly, without Open, so the empty setting just posted stays in place.
        Using form As New frmSupportForm With {.Mode = 1, .momentaneSchnittstellenVersion = "5.2.1"}
            form.Show()
            Assert.False(Find(form, "lblNeusteVersion").Visible)
        End Using
    End Sub
End Class
