' Imports open shop orders while a progress bar runs. The Load handler only starts Timer, and its
' tick stops the timer and calls IReadOrders. IReadOrders gets the order ids from
' ImportOrders.ReadOpenOrders and fetches each order as JSON (mode 8). It converts each order to
' XML under RootNode and passes it to ImportOrders.ImportOrder2. After a successful import it
' looks up a status with GetState and sends it with UpdateOrders.IUpdateOrderByID. The form closes
' itself when done, or at once when no credentials exist.
Imports Sagede.OfficeLine.Data
Imports Sagede.Core.Tools
Public Class frmImportOrders
    Dim i As Integer
    Public OrderIDs() As String

    ''' <summary>
    ''' The numbered states mirror the Mandant properties 73010 to 73016 read in GetState. StateOhne
    ''' means no property matched.
    ''' </summary>
    Public Enum State As Integer
        StateInBearbeitung = 1
        StateKomplettAbgeschlossen = 2
        StateTeilweiseAbgeschlossen = 3
        StateStorniert = 4
        StateLieferBereit = 5
        StateTeilweiseAusgeliefert = 6
        StateKomplettAusgeliefert = 7
        StateOhne = 10
    End Enum

    Private Sub frmImportOrders_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Timer.Start()
    End Sub

    ''' <summary>
    ''' Finds the Mandant property in the range 73010 to 73016 whose Wert equals the given value and
    ''' maps it to State. Because of the descending order, the highest property wins when several
    ''' match; for example, "1" stored in both 73011 and 73013 gives StateStorniert.
    ''' </summary>
    Public Function GetState(ByVal Wert As String) As State
        Dim selectCmd As String = "SELECT Wert, Eigenschaft FROM KHKMandanten" _
                & " WHERE Mandant =" & ShopwareConnector._mandant.Id _
                & " AND Jahr=0 AND Eigenschaft >= 73010 AND Eigenschaft <= 73016" _
                & " AND Wert = '" & Replace(Wert, "'", "''") & "' " _
                & " ORDER BY Eigenschaft DESC"

        Dim rs As GenericRecordset = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs.Open(selectCmd, True)

        If Not rs.EOF Then
            Select Case ConversionHelper.ToString(rs("Eigenschaft"))
                Case "73010"
                    rs.Close()
                    Return State.StateInBearbeitung
                Case "73011"
                    rs.Close()
                    Return State.StateKomplettAbgeschlossen
                Case "73012"
                    rs.Close()
                    Return State.StateTeilweiseAbgeschlossen
                Case "73013"
                    rs.Close()
                    Return State.StateStorniert
                Case "73014"
                    rs.Close()
                    Return State.StateLieferBereit
                Case "73015"
                    rs.Close()
                    Return State.StateTeilweiseAusgeliefert
                Case "73016"
                    rs.Close()
                    Return State.StateKomplettAusgeliefert
            End Select
        End If

        rs.Close()
        Return State.StateOhne
    End Function

    Public Sub IReadOrders()
        Dim RestQuery As String
        Dim OrderIDsCount As Integer = 0
        Dim ConnectionString, ConnectionParameter As String
        Dim webClient As New Net.WebClient

        ConnectionString = Tools.GetCredentials()

        If ConnectionString = "" Then
            Me.Close()
            Exit Sub
        End If

        ProgressBar.Step = 1

        ImportOrders.ReadOpenOrders(ConnectionString, OrderIDs, False) 'OrderIDs wird hier gesetzt.

        If OrderIDs.Length = 1 Then
            ProgressBar.Maximum = 1
        Else
            ProgressBar.Maximum = OrderIDs.Length
        End If

        Do Until OrderIDs.Length = OrderIDsCount
            ' An empty entry shows the index twice, e.g. index 2 gives "[2 / 2]". Its request
            ' below is still sent with an empty id.
            If OrderIDs(OrderIDsCount) = Nothing Then
                lblAnzahl.Text = "[" & OrderIDsCount & " / " & OrderIDsCount & "]"
            Else
                lblAnzahl.Text = "[" & OrderIDsCount + 1 & " / " & OrderIDs.Length & "]"
            End If

            lblAnzahl.Visible = True

            Dim wsIDArticle As String = "orders/" & OrderIDs(OrderIDsCount)
            ConnectionParameter = ConnectionString & "&mode=8&section=" & wsIDArticle 'Bestellungdaten holen

            Dim orderState As State
            Dim doc As New Xml.XmlDocument()
            Dim root As Xml.XmlElement
            root = doc.CreateElement("RootNode")

            Try
                RestQuery = webClient.DownloadString(ConnectionParameter)
                doc = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(RestQuery, "RootNode")
                If ImportOrders.ImportOrder2(False, doc) Then
                    ' The integer 1 becomes the string "1", so every order gets the state whose
                    ' property holds "1".
                    orderState = GetState(1) 'Status aus DB laden
                    ' With no matching property, no status update is sent.
                    If orderState <> State.StateOhne Then
                        UpdateOrders.IUpdateOrderByID(CInt(OrderIDs(OrderIDsCount)), orderState)
                    End If
                End If

                ProgressBar.PerformStep()
                ProgressBar.Refresh()
                Me.Refresh()
                ' Adds a short pause after each order so the progress bar visibly advances.
                System.Threading.Thread.Sleep(100)
            Catch ex As Exception
                ' An error is shown for the current order only; the counter still advances and the
                ' loop continues with the next id.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler")
            End Try
            OrderIDsCount += 1
        Loop

        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs the import from the first tick after Load. Stopping the timer first keeps later ticks
    ''' from starting the import again.
    ''' </summary>
    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        If i = 0 Then
            Timer.Stop()
            IReadOrders()
        End If
    End Sub
End Class
