Imports Sagede.Core.Tools

''' <summary>
''' Progress dialog that takes the shop's units into jaldetoWebshopEinheiten (main language,
''' SprachID 1): known UnitIDs get the shop's name, new ones are added with the shop's unit as
''' Mengeneinheit and the UnitID as EinheitID.
''' </summary>
Public Class frmImportUnits
    ''' <summary>
    ''' i counts the units handled and feeds the label. Timer_Tick starts the import only while it
    ''' is 0.
    ''' </summary>
    Dim i As Integer

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Private Sub frmImportUnits_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer.Start()
    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        If i = 0 Then
            Timer.Stop()
            IImportUnits()
        End If
    End Sub

    Private Sub IImportUnits()
        Dim sUrlCredentials As String = GetCredentials()
        If sUrlCredentials = "" Then Me.Close() : Exit Sub

        Try
            ' aUnits is typed Object, so Count and the For Each are resolved late, at run time.
            Dim aUnits As Object = GetShopData(sUrlCredentials, "units")
            ' An empty list still gives a Maximum of 1.
            ProgressBar.Maximum = Math.Max(aUnits.Count, 1)
            ProgressBar.Step = 1
            For Each dictUnit As Dictionary(Of String, Object) In aUnits
                i += 1
                lblAnzahl.Text = "[" & i & " / " & aUnits.Count & "]"
                lblAnzahl.Visible = True
                ' This is an upsert keyed by UnitID with SprachID 1, and rows in other languages
                ' are untouched. A unit with id 3, name "Liter" and unit "l" is inserted as
                ' EinheitID 3, Mengeneinheit "l" and UnitBez "Liter". Later runs change only its
                ' UnitBez.
                ExecuteSQL("UPDATE jaldetoWebshopEinheiten SET UnitBez=@p1 WHERE UnitID=@p0 AND SprachID=1;" _
                    & " INSERT INTO jaldetoWebshopEinheiten(EinheitID,Mengeneinheit,UnitID,UnitBez,SprachID) SELECT @p0,@p2,@p0,@p1,1" _
                    & " WHERE NOT EXISTS (SELECT UnitID FROM jaldetoWebshopEinheiten WHERE UnitID=@p0 AND SprachID=1)",
                    ConversionHelper.ToInt32(dictUnit("id")), ConversionHelper.ToString(JsonItem(dictUnit, "name")), ConversionHelper.ToString(JsonItem(dictUnit, "unit")))
                ProgressBar.PerformStep()
                Me.Refresh()
            Next
        Catch ex As Exception
            ' The first failure ends the loop. Units already written stay.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler Import")
        End Try

        Me.Close()
    End Sub

End Class
