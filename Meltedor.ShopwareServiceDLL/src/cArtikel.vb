' Sends articles marked in Office Line to the Shopware webshop through a ShopwareConnector that
' the constructor builds and initialises for one Mandant. UpdateArtikel and InsertArtikel follow
' the same path. Each reads the articles linked in jaldetoWebshopArtikel whose update or insert
' flag is -1. For each one it uploads the media and then updates or adds the article, and it sets
' that article's flag to 0. At the end it writes the count to jaldetoWebshopServiceLog. Both
' methods read _Mandant and oShopware, so the instance must be built with a non-null Mandant, or
' they throw a NullReferenceException.
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Shared
Imports Sagede.OfficeLine.Data.Devices.Main
Imports Sagede.OfficeLine.Shared.Function_Datei
Public Class cArtikel

    ''' <summary>
    ''' Both sync methods share this connector, which is only created when a Mandant is given.
    ''' </summary>
    Private oShopware As ShopwareConnector.ShopwareConnector
    Private _Mandant As Sagede.OfficeLine.Engine.Mandant

    ''' <summary>
    ''' With no Mandant the connector is never created. An exception from creating or initialising
    ''' it reaches the caller.
    ''' </summary>
    Public Sub New(ByVal oMandant As Sagede.OfficeLine.Engine.Mandant)

        _Mandant = oMandant

        If (_Mandant Is Nothing) Then

            _Mandant = Nothing
            Exit Sub

        End If

        Try

            oShopware = New ShopwareConnector.ShopwareConnector()
            oShopware.InitMandantNET(_Mandant, False)

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub UpdateArtikel()
        Dim SQLString As String = ""
        Dim iAnzahl As Integer = 0

        ' Only articles with a jaldetoWebshopArtikel row for this Mandant are picked up. A flag of -1
        ' marks pending and 0 marks done.
        SQLString = "SELECT SA.WebshopID, SA.Artikelnummer " &
                "FROM jaldetoWebshopArtikel SA INNER JOIN KHKArtikel A ON A.Mandant=SA.Mandant AND A.Artikelnummer=SA.Artikelnummer " &
                "WHERE SA.Mandant=" & CStr(_Mandant.Id) & " " &
                "AND A.USER_jaldetoWebshopArtikelUpdate=-1"

        ' The recordset is opened before the Try, so the Finally only closes a recordset that
        ' actually opened.
        Dim rs As New Sagede.OfficeLine.Data.GenericRecordset(_Mandant.MainDevice)

        rs.Open(SQLString, False)
        Try

            If Not rs.EOF Then

                Do Until rs.EOF

                    Logger.LogInformation("UpdateArtikel: " & ConversionHelper.ToString(rs("Artikelnummer")))

                    ' Media goes up before the article data. If either call throws, the loop stops
                    ' and the article's flag stays -1, so the next run picks it up again. Articles
                    ' handled earlier keep their 0.
                    oShopware.MedienUploadNET(ConversionHelper.ToString(rs("Artikelnummer")), ConversionHelper.ToInt32(rs("WebshopID")), True)
                    oShopware.UpdateArticle(ConversionHelper.ToInt32(rs("WebshopID")), ConversionHelper.ToString(rs("Artikelnummer")), True, True, False)

                    ' The flag is reset for each article right after it syncs, not in one batch.
                    ' Doubling quotes turns a number such as O'1 into the literal 'O''1'.
                    SQLString = "UPDATE KHKArtikel SET USER_jaldetoWebshopArtikelUpdate=0 " _
                                & "WHERE Mandant=" & CStr(_Mandant.Id) & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'"
                    _Mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQLString)

                    iAnzahl += 1
                    rs.MoveNext()

                Loop

            End If
        Finally
            rs.Close()
        End Try

        ' This runs after the Finally even when no rows matched, and then logs "Anzahl Artikel:
        ' 0". An exception in the loop skips it.
        SQLString = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('UpdateArtikel','" & DateAndTime.Now & "','Anzahl Artikel: " & iAnzahl & "')"
        _Mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQLString)

    End Sub

    Public Sub InsertArtikel()

        Dim SQLString As String = ""
        Dim iAnzahl As Integer = 0

        ' The query matches the one in UpdateArtikel but uses the insert flag. It sorts by
        ' Artikelnummer, so articles are added in that order.
        SQLString = "SELECT SA.WebshopID, SA.Artikelnummer " &
                    "FROM jaldetoWebshopArtikel SA INNER JOIN KHKArtikel A ON " &
                    "A.Mandant=SA.Mandant AND A.Artikelnummer=SA.Artikelnummer " &
                    "WHERE SA.Mandant=" & CStr(_Mandant.Id) & " " &
                    "AND A.USER_jaldetoWebshopArtikelInsert=-1 ORDER BY SA.Artikelnummer"

        Dim rs As New Sagede.OfficeLine.Data.GenericRecordset(_Mandant.MainDevice)

        rs.Open(SQLString, False)
        Try

            If Not rs.EOF Then

                Do Until rs.EOF

                    oShopware.MedienUploadNET(ConversionHelper.ToString(rs("Artikelnummer")), ConversionHelper.ToInt32(rs("WebshopID")), True)
                    ' The three boolean arguments are set differently from the UpdateArticle call.
                    ' Unlike UpdateArtikel, this loop writes no log line per article.
                    oShopware.AddArticle(ConversionHelper.ToInt32(rs("WebshopID")), ConversionHelper.ToString(rs("Artikelnummer")), False, False, True)

                    SQLString = "UPDATE KHKArtikel SET USER_jaldetoWebshopArtikelInsert=0 " _
                                & "WHERE Mandant=" & CStr(_Mandant.Id) & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'"

                    _Mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQLString)

                    iAnzahl += 1
                    rs.MoveNext()

                Loop

            End If
        Finally
            rs.Close()
        End Try
        SQLString = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) " _
        & "VALUES ('InsertArtikel','" & DateAndTime.Now & "','Anzahl Artikel: " & iAnzahl & "')"
        _Mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQLString)

    End Sub

    ''' <summary>
    ''' Appends a timestamped "Lagerbestand" line and a separator to Dienst.txt, under the folder
    ''' value read from property 71067. Any exception is swallowed.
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
