' Runs a one-time category setup for a single webshop. Once the form is shown, a timer tick starts
' AddDataFirstTime, which appends a start marker to the upload error log and reads the shop's root
' category. It then asks the user whether categories should be created and, on Yes, passes each
' distinct category to AddCategories.IAddCategory through add_CatId. WebshopID must be set before
' the form loads. The counter i is shared between the timer guard and the progress display, and
' the form closes itself when the work finishes or is declined.
Imports System.IO
Imports jaldeto.shopware
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data

Public Class frmAddDataFirstTime
    ''' <summary>
    ''' Progress counter that also guards Timer_Tick: it stays 0 until add_CatId starts counting
    ''' from 1.
    ''' </summary>
    Dim i As Integer

    Public WebshopID As Integer
    Public Sprachshop As Boolean
    Public SprachID As Integer

    Private Sub frmAddDataFirstTime_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Deferring the work to the timer lets the form appear before the blocking loop and
        ' message boxes run.
        Timer.Start()

    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick

        If i = 0 Then
            ' Stopping the timer first keeps later ticks from starting the work again while the
            ' message boxes are pumping events.
            Timer.Stop()
            AddDataFirstTime()
        End If

    End Sub
    Public Sub AddDataFirstTime()

        Dim strSELECT As String
        Dim objMain As IGenericRecordset

        Dim connection As IGenericConnection = CType(_mandant.MainDevice, GenericDevice).GenericConnection
        Dim lookup As New GenericDataLookup(connection)

        Dim KatIDShop As Integer
        Dim add_catid As Boolean

        Try
            ' Appends a start marker to the log in the folder held by that property rather than
            ' overwriting it; a failure here only shows a warning, and the run continues.
            Dim FS As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(_mandant.PropertyManager.GetValue(71067) & "Fehler_ShopUpload.txt", True)
            FS.WriteLine("Start: " & Now)
            FS.WriteLine("-----------------------------------------------------------------------")
            FS.Close()
        Catch ex As Exception
            MsgBox("Fehlerprotokoll konnte nicht geöffnet werden!", MsgBoxStyle.Critical, "Öffen Fehlerprotokoll")
        End Try

        ' Root category of this client's webshop, passed unchanged to every IAddCategory call.
        KatIDShop = ConversionHelper.ToInt32(lookup.GetInt32("KatID", "jaldetoWebshop", "Mandant =" & _mandant.Id & " AND WebshopID = " & WebshopID))

        strSELECT = "SELECT jaldetoWebshopArtikel.*, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, KHKArtikelVarianten.AuspraegungID, KHKArtikelVarianten.EANNummer, KHKArtikelVarianten.Gewicht, KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, KHKArtikelVarianten.LagerbestandOhneDispo, KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand " &
                    "from jaldetoWebshopArtikel " &
                    "INNER JOIN KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant " &
                    "INNER JOIN KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant " &
                    "WHERE jaldetoWebshopArtikel.Mandant =" & _mandant.Id & " AND jaldetoWebshopArtikel.WebshopID =" & WebshopID & " AND KHKArtikelVarianten.AuspraegungID=0"

        objMain = New GenericRecordset(_mandant.MainDevice)
        objMain.Open(strSELECT, False)

        Select Case MsgBox("Sollen die Kategorien auch angelegt werden?", MsgBoxStyle.YesNo, "Kategorien")
            Case MsgBoxResult.Yes
                add_catid = True

            Case MsgBoxResult.No
                add_catid = False
                objMain.Close()
                ' Declining closes the form without touching any categories and without showing
                ' the success message.
                Me.Close()
                Exit Sub

        End Select


        If add_catid = True Then
            Me.add_CatId(WebshopID, KatIDShop)
        End If

        objMain.Close()

        MsgBox("Die Kategorien wurden aktualisiert!", MsgBoxStyle.Information, "Aktualisierung")

        Me.Close()

    End Sub
    Sub add_CatId(WebShopID As Integer, KatIDShop As Integer)
        Dim strSELECT As String

        ' GROUP BY with HAVING on the same webshop and client returns each KatID once, even when
        ' several rows share it.
        strSELECT = "SELECT KatID FROM jaldetoWebshopKategorien GROUP BY KatID,WebshopID,Mandant HAVING WebShopID=" & WebShopID & " AND Mandant=" & _mandant.Id & ""

        Dim objKat As IGenericRecordset
        objKat = New GenericRecordset(_mandant.MainDevice)
        objKat.Open(strSELECT, False)


        ProgressBar.Step = 1
        ' One step per category, so the bar reaches its maximum after the last record; the label
        ' counts from 1, e.g. [1 / 5] while the first of five categories is processed.
        ProgressBar.Maximum = objKat.RecordCount
        i = 1

        While Not objKat.EOF
            lblAnzahl.Text = "[" & i & " / " & objKat.RecordCount & "]"
            lblAnzahl.Visible = True

            Call AddCategories.IAddCategory(CInt(objKat.Item("KatID")), KatIDShop, WebShopID)

            ProgressBar.PerformStep()
            ProgressBar.Refresh()
            Me.Refresh()

            objKat.MoveNext()
            i += 1
        End While

        objKat.Close()

    End Sub
End Class
