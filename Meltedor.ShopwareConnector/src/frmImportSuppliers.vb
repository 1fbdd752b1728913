Imports Sagede.Core.Tools

''' <summary>
''' Progress dialog that takes the shop's manufacturers into jaldetoWebshopHersteller: known IDs get
''' name and link, new ones are added with the name as Matchcode.
''' </summary>
Public Class frmImportSuppliers
    ''' <summary>
    ''' i counts the manufacturers handled and feeds the label. Timer_Tick starts the import only
    ''' while it is 0.
    ''' </summary>
    Dim i As Integer

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Private Sub frmImportSuppliers_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer.Start()
    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        If i = 0 Then
            Timer.Stop()
            IImportSuppliers()
        End If
    End Sub

    Private Sub IImportSuppliers()
        Dim sUrlCredentials As String = GetCredentials()
        If sUrlCredentials = "" Then Me.Close() : Exit Sub

        Try
            ' aSuppliers is typed Object, so Count and the For Each are resolved late, at run
            ' time.
            Dim aSuppliers As Object = GetShopData(sUrlCredentials, "manufacturers")
            ' An empty list still gives a Maximum of 1.
            ProgressBar.Maximum = Math.Max(aSuppliers.Count, 1)
            ProgressBar.Step = 1
            For Each dictSupplier As Dictionary(Of String, Object) In aSuppliers
                i += 1
                lblAnzahl.Text = "[" & i & " / " & aSuppliers.Count & "]"
                lblAnzahl.Visible = True
                ' This is an upsert keyed by Mandant and HerstellerID. An existing row changes
                ' only Name and Link and keeps its Kto and Matchcode. A new row gets Kto NULL and
                ' the name as Matchcode.
                ExecuteSQL("UPDATE jaldetoWebshopHersteller SET Name=@p2, Link=@p3 WHERE Mandant=@p0 AND HerstellerID=@p1;" _
                    & " INSERT INTO jaldetoWebshopHersteller(HerstellerID,Name,Mandant,Kto,Matchcode,Link) SELECT @p1,@p2,@p0,NULL,@p2,@p3" _
                    & " WHERE NOT EXISTS (SELECT HerstellerID FROM jaldetoWebshopHersteller WHERE Mandant=@p0 AND HerstellerID=@p1)",
                    _mandant.Id, ConversionHelper.ToInt32(dictSupplier("id")), ConversionHelper.ToString(dictSupplier("name")), ConversionHelper.ToString(JsonItem(dictSupplier, "link")))
                ProgressBar.PerformStep()
                Me.Refresh()
            Next
        Catch ex As Exception
            ' The first failure ends the loop. Manufacturers already written stay in the table.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler Import")
        End Try

        Me.Close()
    End Sub

End Class
