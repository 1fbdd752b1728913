' Stand-in for the host's helper and logging types (Sagede.Core.Tools, Sagede.Core.Logging,
' Sagede.OfficeLine.Shared.Logger): conversions that give the type's empty value for Nothing, DBNull
' or text that is no such value; logs to stderr.
Namespace Sagede.Core.Tools
    Public NotInheritable Class ConversionHelper
        Private Shared Function IsEmpty(value As Object) As Boolean
            Return value Is Nothing OrElse value Is DBNull.Value OrElse (TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value)))
        End Function

        Private Shared Function Convert(Of T)(value As Object, conversion As Func(Of Object, T)) As T
            If IsEmpty(value) Then Return Nothing
            Try
                Return conversion(value)
            Catch ex As InvalidCastException
                Return Nothing
            End Try
        End Function

        Public Shared Shadows Function ToString(value As Object) As String
            Return If(value Is Nothing OrElse value Is DBNull.Value, "", System.Convert.ToString(value))
        End Function

        Public Shared Function ToInt32(value As Object) As Integer
            Return Convert(Of Integer)(value, Function(v) CInt(v))
        End Function

        Public Shared Function ToInt16(value As Object) As Short
            Return Convert(Of Short)(value, Function(v) CShort(v))
        End Function

        Public Shared Function ToDecimal(value As Object) As Decimal
            Return Convert(Of Decimal)(value, Function(v) CDec(v))
        End Function

        Public Shared Function ToDouble(value As Object) As Double
            Return Convert(Of Double)(value, Function(v) CDbl(v))
        End Function

        Public Shared Function ToBoolean(value As Object) As Boolean
            Return Convert(Of Boolean)(value, Function(v) CBool(v))
        End Function

        Public Shared Function ToDBBoolean(value As Object) As Short
            Return If(ToBoolean(value), -1S, 0S)
        End Function

        Public Shared Function ToDateTime(value As Object) As Date
            Return Convert(Of Date)(value, Function(v) CDate(v))
        End Function
    End Class
End Namespace

Namespace Sagede.Core.Logging
    Public Interface ILogger
        Sub LogError(message As String)
        Sub LogInformation(message As String)
        Sub [Error](message As String)
        Sub Information(message As String)
    End Interface

    Public NotInheritable Class LogManager
        Public Shared Function GetLogger(Optional area As String = "", Optional name As String = "") As ILogger
            Return New StandardErrorLogger()
        End Function

        Private Class StandardErrorLogger
            Implements ILogger
            Public Sub LogError(message As String) Implements ILogger.LogError, ILogger.Error
                Console.Error.WriteLine("ERROR " & message)
            End Sub
            Public Sub LogInformation(message As String) Implements ILogger.LogInformation, ILogger.Information
                Console.Error.WriteLine("INFO " & message)
            End Sub
        End Class
    End Class
End Namespace

Namespace Sagede.OfficeLine.Shared
    Public NotInheritable Class Logger
        Public Shared Sub LogError(message As String)
            Console.Error.WriteLine("ERROR " & message)
        End Sub
        Public Shared Sub LogWarning(message As String)
            Console.Error.WriteLine("WARN " & message)
        End Sub
        Public Shared Sub LogInformation(message As String)
            Console.Error.WriteLine("INFO " & message)
        End Sub
    End Class
End Namespace
