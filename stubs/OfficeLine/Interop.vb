' Stand-in for the host's COM interop wrappers: OLSysIInterop7x/8x.Mandant is what Office Line hands
' to a COM add-in, Sagede.OfficeLine.Interop7x/8x.Mandant wraps the engine's Mandant behind it.
Namespace OLSysIInterop71
    Public Interface Mandant
    End Interface
End Namespace
Namespace OLSysIInterop80
    Public Interface Mandant
    End Interface
End Namespace
Namespace OLSysIInterop81
    Public Interface Mandant
    End Interface
End Namespace

Namespace Sagede.OfficeLine
    Public MustInherit Class InteropMandant
        Private ReadOnly _mandant As Engine.Mandant

        Protected Sub New(mandant As Engine.Mandant)
            _mandant = mandant
        End Sub

        Public Function GetRealObject() As Engine.Mandant
            Return _mandant
        End Function
    End Class
End Namespace
Namespace Sagede.OfficeLine.Interop71
    Public Class Mandant
        Inherits InteropMandant
        Implements OLSysIInterop71.Mandant
        Public Sub New(mandant As Engine.Mandant)
            MyBase.New(mandant)
        End Sub
    End Class
End Namespace
Namespace Sagede.OfficeLine.Interop80
    Public Class Mandant
        Inherits InteropMandant
        Implements OLSysIInterop80.Mandant
        Public Sub New(mandant As Engine.Mandant)
            MyBase.New(mandant)
        End Sub
    End Class
End Namespace
Namespace Sagede.OfficeLine.Interop81
    Public Class Mandant
        Inherits InteropMandant
        Implements OLSysIInterop81.Mandant
        Public Sub New(mandant As Engine.Mandant)
            MyBase.New(mandant)
        End Sub
    End Class
End Namespace
