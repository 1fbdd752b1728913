' Lets a caller start an order update for one client (Mandant): the constructor builds a
' MeltedorShopwareServiceOrders once, and each UpdateBestellungen call reuses it.
Imports System.IO
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine
Imports Meltedor.ShopwareServiceOrders
Imports Sagede.OfficeLine.Data.Devices.Main

Public Class cUpdateBestellungen
    Private oOrders As MeltedorShopwareServiceOrders
    Dim _Mandant As Mandant
    Public Sub New(ByVal oMandant As Mandant)
        _Mandant = oMandant
        If _Mandant Is Nothing Then
            _Mandant = Nothing
        Else
            Try
                ' An exception while building the orders object is rethrown unchanged, so the
                ' caller never gets an instance from a failed construction.
                oOrders = New MeltedorShopwareServiceOrders(_Mandant)
            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Precondition: oOrders is set; it stays Nothing when the client was Nothing.
    ''' </summary>
    Public Sub UpdateBestellungen()
        oOrders.UpdateOrders()
    End Sub
    Private Sub TextinFile()
        Try
            ' The folder path from the property manager is joined directly to the file name, so it
            ' needs a trailing separator. True appends to the file, and any write error is
            ' ignored.
            Dim ZielFile As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(_Mandant.PropertyManager.GetValue(71067) & "Dienst.txt", True)
            ZielFile.WriteLine(Now() & " | UpdateBestellungen")
            ZielFile.WriteLine("-----------------------------------------------------------------------")
            ZielFile.Close()
        Catch ex As Exception

        End Try
    End Sub


End Class
