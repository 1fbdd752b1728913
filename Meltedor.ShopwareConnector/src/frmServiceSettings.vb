Imports Sagede.OfficeLine.Data
Imports Sagede.Core.Tools

''' <summary>
''' Edits the service's schedule rows (jaldetoWebshopService): time window, timer, rest mode and
''' whether the job runs. Index and Funktion stay as they are.
''' </summary>
Public Class frmServiceSettings
    ''' <summary>
    ''' Holds the rows in memory as the grid's data source. Saving writes back from this table, not
    ''' from the grid.
    ''' </summary>
    Dim oTable As New DataTable

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Private Sub frmServiceSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oRecordset As New GenericRecordset(_mandant.MainDevice)

        ' Index, TimerMinuten and Ruhemodus are typed Integer and the rest String. Aktiv is added
        ' separately as Boolean, so the grid shows it as a check box.
        For Each sColumn As String In {"Index", "Funktion", "ZeitVon", "ZeitBis", "TimerMinuten", "Ruhemodus"}
            oTable.Columns.Add(sColumn, If(sColumn = "TimerMinuten" Or sColumn = "Ruhemodus" Or sColumn = "Index", GetType(Integer), GetType(String)))
        Next
        oTable.Columns.Add("Aktiv", GetType(Boolean))
        ' Ordering by Index gives the same row order every time the form opens.
        oRecordset.Open("SELECT * FROM jaldetoWebshopService ORDER BY [Index]")
        Do Until oRecordset.EOF
            oTable.Rows.Add(oRecordset("Index"), oRecordset("Funktion"), oRecordset("ZeitVon"), oRecordset("ZeitBis"), oRecordset("TimerMinuten"), oRecordset("Ruhemodus"), ConversionHelper.ToBoolean(oRecordset("Aktiv")))
            oRecordset.MoveNext()
        Loop
        oRecordset.Close()
        grdService.DataSource = oTable
        ' Index is the key of the UPDATE on save, and Funktion is never written, so both are
        ' locked.
        grdService.Columns("Index").ReadOnly = True
        grdService.Columns("Funktion").ReadOnly = True
    End Sub

    Private Sub btnSpeichern_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSpeichern.Click
        ' Ends the cell edit still open, so a value still being typed is taken into the rows that
        ' are saved.
        grdService.EndEdit()
        For Each oRow As DataRow In oTable.Rows
            ' One UPDATE per row, keyed by Index. Rows are only changed, never added or deleted.
            ExecuteSQL("UPDATE jaldetoWebshopService SET ZeitVon=@p1, ZeitBis=@p2, TimerMinuten=@p3, Ruhemodus=@p4, Aktiv=@p5 WHERE [Index]=@p0",
                oRow("Index"), oRow("ZeitVon"), oRow("ZeitBis"), oRow("TimerMinuten"), oRow("Ruhemodus"), ConversionHelper.ToDBBoolean(oRow("Aktiv")))
        Next
        MsgBox("Die Diensteinstellungen wurden gespeichert!", MsgBoxStyle.Information, "Diensteinstellungen")
        Me.Close()
    End Sub

End Class
