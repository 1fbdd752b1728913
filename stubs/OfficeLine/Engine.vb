' Stand-in for the Office Line engine (Sagede.OfficeLine.Engine): a session is a PostgreSQL database
' on this machine, a Mandant reads its settings from KHKMandanten. Host and port come from the
' environment (OFFICELINE_PGHOST, OFFICELINE_PGPORT; default the local socket), the licence serial
' number from OFFICELINE_SERIALNUMBER.
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.Devices.Main

Namespace Sagede.OfficeLine.Engine

    Public Enum ApplicationToken
        Abf
    End Enum

    Public Class NamePasswordCredential
        Public ReadOnly Property Name As String
        Public ReadOnly Property Password As String

        Public Sub New(name As String, password As String)
            Me.Name = name
            Me.Password = password
        End Sub
    End Class

    Public NotInheritable Class ApplicationEngine
        Public Shared Function CreateSession(database As String, token As ApplicationToken, options As Object, credential As NamePasswordCredential) As Session
            Return New Session(database, credential)
        End Function
    End Class

    Public Class Session
        Implements IDisposable
        Private ReadOnly _database As String
        Private ReadOnly _credential As NamePasswordCredential

        Friend Sub New(database As String, credential As NamePasswordCredential)
            _database = database
            _credential = If(credential, New NamePasswordCredential(Environment.UserName, ""))
        End Sub

        Public Function CreateMandant(id As Short) As Mandant
            Dim host = If(Environment.GetEnvironmentVariable("OFFICELINE_PGHOST"), "/var/run/postgresql")
            Dim port = If(Environment.GetEnvironmentVariable("OFFICELINE_PGPORT"), "5432")
            Dim user = If(String.IsNullOrEmpty(_credential.Name), Environment.UserName, _credential.Name)
            Dim cs = $"Host={host};Port={port};Database={_database};Username={user};Pooling=false" & If(String.IsNullOrEmpty(_credential.Password), "", $";Password={_credential.Password}")
            Return New Mandant(id, New MainDevice(cs), user)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Mandant
        Public ReadOnly Property Id As Short
        Public ReadOnly Property MainDevice As MainDevice
        Public ReadOnly Property PropertyManager As PropertyManager
        Public ReadOnly Property License As MandantLicense
        Public ReadOnly Property Benutzer As Benutzer

        Friend Sub New(id As Short, device As MainDevice, user As String)
            Me.Id = id
            MainDevice = device
            PropertyManager = New PropertyManager(Me)
            License = New MandantLicense()
            Benutzer = New Benutzer With {.Name = user}
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class Benutzer
        Public Property Name As String
    End Class

    Public Class MandantLicense
        Public ReadOnly Property SerialNumber As String = If(Environment.GetEnvironmentVariable("OFFICELINE_SERIALNUMBER"), "")
        Public ReadOnly Property FullSerialNumber As String
            Get
                Return SerialNumber
            End Get
        End Property
    End Class

    ''' <summary>The Mandant's settings: KHKMandanten (Mandant, Jahr=0, Eigenschaft, Wert); an unset
    ''' or empty value gives Nothing.</summary>
    Public Class PropertyManager
        Private ReadOnly _mandant As Mandant

        Friend Sub New(mandant As Mandant)
            _mandant = mandant
        End Sub

        Public Function GetValue(id As Integer) As Object
            Dim value = Convert.ToString(Rows(_mandant, "SELECT Wert FROM KHKMandanten WHERE Mandant=@p0 AND Jahr=0 AND Eigenschaft=@p1", _mandant.Id, id).FirstOrDefault()?("Wert"))
            Return If(String.IsNullOrEmpty(value), Nothing, value)
        End Function
    End Class

End Namespace

Namespace Sagede.OfficeLine.Data.Devices.Main
    Partial Public Class MainDevice
        Inherits GenericDevice

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class
End Namespace
