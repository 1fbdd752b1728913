' Gives a caller one entry point for fetching webshop orders. It builds a ShopwareConnector for
' the Mandant passed in and hands the whole order import to the connector's ReadOrdersService.
Imports Sagede.OfficeLine.Shared
Imports Sagede.OfficeLine.Data.Devices.Main
Public Class cBestellungen
    Private oShopware As ShopwareConnector.ShopwareConnector
    Private _Mandant As Sagede.OfficeLine.Engine.Mandant

    Public Sub New(ByVal oMandant As Sagede.OfficeLine.Engine.Mandant)

        _Mandant = oMandant

        ' With no Mandant the connector stays Nothing. BestellungenAbrufen then throws a
        ' NullReferenceException.
        If (_Mandant Is Nothing) Then

            _Mandant = Nothing
            Exit Sub

        End If

        Try
            oShopware = New ShopwareConnector.ShopwareConnector()
            oShopware.InitMandantNET(_Mandant, False)


        Catch ex As Exception
            ' Any exception from creating or initialising the connector reaches the caller
            ' unchanged.
            Throw
        End Try
    End Sub

    Public Sub BestellungenAbrufen()

        oShopware.ReadOrdersService()

    End Sub

    ''' <summary>
    ''' Appends a timestamped "Bestellungen" line to Dienst.txt and ignores any error.
    ''' </summary>
    Private Sub TextinFile()

        Try
            Dim objWriter As System.IO.StreamWriter
            objWriter = My.Computer.FileSystem.OpenTextFileWriter(_Mandant.PropertyManager.GetValue(71067) & "Dienst.txt", True)
            objWriter.WriteLine(DateAndTime.Now & " | Bestellungen")
            objWriter.WriteLine("-----------------------------------------------------------------------")
            objWriter.Close()
        Catch ex As Exception
        End Try

    End Sub
End Class
