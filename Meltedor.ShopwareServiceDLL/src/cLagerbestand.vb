' Lets a caller trigger a stock update to the webshop. It creates a ShopwareConnector for the
' given Mandant and delegates the whole update to the connector's UpdateInstockService.
Imports Sagede.OfficeLine.Shared
Imports Sagede.OfficeLine.Data.Devices.Main

Public Class cLagerbestand

    Private oShopware As ShopwareConnector.ShopwareConnector
    Private _Mandant As Sagede.OfficeLine.Engine.Mandant

    Public Sub New(ByVal oMandant As Sagede.OfficeLine.Engine.Mandant)

        _Mandant = oMandant

        ' With no Mandant the connector stays Nothing. A later UpdateLagerbestaende call then
        ' throws a NullReferenceException.
        If (_Mandant Is Nothing) Then
            _Mandant = Nothing
            Exit Sub
        End If

        Try

            oShopware = New ShopwareConnector.ShopwareConnector()
            oShopware.InitMandantNET(_Mandant, False)

        Catch ex As Exception
            ' Exceptions from building or initialising the connector are passed on unchanged.
            Throw
        End Try

    End Sub

    Public Sub UpdateLagerbestaende()

        oShopware.UpdateInstockService()

    End Sub

    ''' <summary>
    ''' Appends a timestamped "Lagerbestand" line to Dienst.txt and swallows any error.
    ''' </summary>
    Private Sub TextinFile()

        Try
            Dim objWriter As System.IO.StreamWriter
            objWriter = My.Computer.FileSystem.OpenTextFileWriter(_Mandant.PropertyManager.GetValue(71067) & "Dienst.txt", True)
            objWriter.WriteLine(DateAndTime.Now & " | Lagerbestand")
            objWriter.WriteLine("-----------------------------------------------------------------------")
            objWriter.Close()
        Catch ex As Exception
        End Try

    End Sub

End Class
