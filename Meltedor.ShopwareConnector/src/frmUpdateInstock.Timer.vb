' Holds the stock-update form's settings and runs its work from a timer. Loading starts the timer,
' and the first tick that finds i at 0 stops it and calls IUpdateInstock, which reads the public
' fields below.
Imports System.Web.Script.Serialization
Imports Sagede.OfficeLine.Data

Partial Public Class frmUpdateInstock

    Inherits System.Windows.Forms.Form

    Friend WithEvents Timer As System.Windows.Forms.Timer
    Dim i As Int32
    Public WebshopID As Int32
    Public Lagerkennung As String
    Public mitVarianten As Boolean
    Public iMode As Integer
    Public iKatID As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmUpdateInstock_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Timer.Start()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick

        If i = 0 Then
            Timer.Stop()
            IUpdateInstock()
        End If
    End Sub
End Class
