Imports System.Net.Mail
Imports System.Math
Imports System.Security
Imports Sagede.OfficeLine.Data
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Sagede.OfficeLine.Data.Entities
Imports Sagede.OfficeLine.Wawi.LagerEngine

Partial Public Class frmUpdateOrders
    Inherits System.Windows.Forms.Form
    Dim i As Int32
    ''' <summary>
    '''     Konstruktor
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    '''     Timer aktivieren
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub frmUpdateOrders_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Starting the update from a timer lets the form and its progress bar appear before the
        ' update begins.
        Timer.Start()
    End Sub

    ''' <summary>
    '''     Timer
    ''' </summary>
    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick

        If i = 0 Then
            ' Stopping the timer first means the update starts only once, even if later ticks are
            ' raised while it is still running.
            Timer.Stop()
            UpdateOrders()
        End If
    End Sub

    ''' <summary>
    '''     Bestellungen aktualisieren (wie der Dienst, über ShopwareConnector.UpdateBestellungen)
    ''' </summary>
    Private Sub UpdateOrders()
        Call New ShopwareConnector().UpdateBestellungen()
        Me.Close()
    End Sub

End Class
