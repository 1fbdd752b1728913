' Stand-in for the Office Line host's part: it opens a session and Mandant for a database, hands the
' add-in the interop Mandant its InitMandant asks for, and calls its methods the way a macro does; or,
' as after saving a document or stock posting, calls the add-in's DCM callback with its context.
'   Host <database> <mandant> <progid> <method> [args...] [-- <method> [args...]]...
'   (calls on one object, in order, separated by a lone --; an argument @Mandant stands for the interop Mandant)
'   Host <database> <mandant> dcm <EKBelegSave|VKBelegSave|LagerbuchungSaveDirect> <BelID|BuchungsHandle>
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Shared.Customizing
Imports Sagede.OfficeLine.Wawi.BelegEngine
Imports Sagede.OfficeLine.Wawi.LagerEngine

Public Module Host
    Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("Host <Datenbank> <Mandant> <ProgID> <Methode> [Argumente...] [-- <Methode> [Argumente...]]...")
            Return 2
        End If
        Dim mandant = ApplicationEngine.CreateSession(args(0), ApplicationToken.Abf, Nothing, Nothing).CreateMandant(CShort(args(1)))
        If args(2) = "dcm" Then
            Console.WriteLine(Dcm(mandant, args(3), CInt(args(4))))
            Return 0
        End If
        Dim calls As New List(Of List(Of Object)) From {New List(Of Object)}
        For Each arg In args.Skip(3)
            If arg = "--" Then calls.Add(New List(Of Object)) Else calls.Last().Add(arg)
        Next
        For Each result In Invoke(mandant, args(2), calls.Select(Function(c) c.ToArray()))
            If result IsNot Nothing Then Console.WriteLine(result)
        Next
        Return 0
    End Function

    ''' <summary>One call: the method with its arguments on a new add-in object.</summary>
    Public Function Invoke(mandant As Mandant, progId As String, method As String, args As Object()) As Object
        Return Invoke(mandant, progId, {New Object() {method}.Concat(args).ToArray()}).Single()
    End Function

    ''' <summary>CreateObject(progid), InitMandant with the interop Mandant of the version the class
    ''' declares, then each call (method name, arguments) by CallByName on that object, in order;
    ''' each result is yielded when its call ends.</summary>
    Public Iterator Function Invoke(mandant As Mandant, progId As String, calls As IEnumerable(Of Object())) As IEnumerable(Of Object)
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
        For Each c In calls
            Dim before = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
            Dim result = CallByName(addIn, CStr(c(0)), CallType.Method, c.Skip(1).Select(Function(a) If("@Mandant".Equals(a), wrapper, a)).ToArray())
            ' The host's message loop: a window the call left open (Show) runs until it closes.
            While Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Any(Function(f) f.Visible AndAlso Not before.Contains(f))
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Yield result
        Next
    End Function

    ''' <summary>Builds the DCM context of the event for the saved document (BelID in KHKEKBelege or
    ''' KHKVKBelege) or stock posting (BuchungsHandle) and calls the add-in's DCM callback.</summary>
    Public Function Dcm(mandant As Mandant, eventName As String, key As Integer) As Boolean
        Dim listId = CType([Enum].Parse(GetType(DcmDefinitionManager.DcmListId), eventName), DcmDefinitionManager.DcmListId)
        Dim context As IDcmContext
        If listId = DcmDefinitionManager.DcmListId.LagerbuchungSaveDirect Then
            context = New DcmContextLagerbuchung(mandant, listId, New Lagerplatzbuchung(mandant, key))
        Else
            Dim beleg As New Beleg(mandant, Sagede.OfficeLine.Wawi.Tools.Erfassungsart.fWDisposition) With {.Einkauf = listId = DcmDefinitionManager.DcmListId.EKBelegSave}
            beleg.Load(key)
            context = New DcmContextBeleg(mandant, listId, beleg)
        End If
        Return New Meltedor.Shopware.DCM.DCM().Entry(context)
    End Function
End Module
