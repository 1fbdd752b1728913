' Stand-in for the Office Line host's part: it opens a session and Mandant for a database, hands the
' add-in the interop Mandant its InitMandant asks for, and calls one method the way a macro does.
'   Host <database> <mandant> <progid> <method> [args...]   (an argument @Mandant stands for the interop Mandant)
Imports Sagede.OfficeLine.Engine

Public Module Host
    Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("Host <Datenbank> <Mandant> <ProgID> <Methode> [Argumente...]")
            Return 2
        End If
        Dim mandant = ApplicationEngine.CreateSession(args(0), ApplicationToken.Abf, Nothing, Nothing).CreateMandant(CShort(args(1)))
        Dim result = Invoke(mandant, args(2), args(3), args.Skip(4).Cast(Of Object).ToArray())
        If result IsNot Nothing Then Console.WriteLine(result)
        Return 0
    End Function

    ''' <summary>CreateObject(progid), InitMandant with the interop Mandant of the version the class
    ''' declares, then the method by CallByName.</summary>
    Public Function Invoke(mandant As Mandant, progId As String, method As String, args As Object()) As Object
        Dim addIn = CreateObject(progId)
        Dim init = addIn.GetType().GetMethod("InitMandant")
        Dim wanted = init.GetParameters()(0).ParameterType
        Dim wrapperType = GetType(Sagede.OfficeLine.InteropMandant).Assembly.GetTypes().First(Function(t) Not t.IsInterface AndAlso wanted.IsAssignableFrom(t))
        Dim wrapper = Activator.CreateInstance(wrapperType, mandant)
        Dim initArgs As New List(Of Object) From {wrapper}
        For Each p In init.GetParameters().Skip(1)
            initArgs.Add(If(p.IsOptional, p.DefaultValue, If(p.ParameterType.IsValueType, Activator.CreateInstance(p.ParameterType), Nothing)))
        Next
        init.Invoke(addIn, initArgs.ToArray())
        Dim before = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
        Dim result = CallByName(addIn, method, CallType.Method, args.Select(Function(a) If("@Mandant".Equals(a), wrapper, a)).ToArray())
        ' The host's message loop: a window the call left open (Show) runs until it closes.
        While Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Any(Function(f) f.Visible AndAlso Not before.Contains(f))
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return result
    End Function
End Module
