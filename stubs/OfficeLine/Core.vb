' Stand-in for the host's helper and logging types (Sagede.Core.Tools, Sagede.Core.Logging,
' Sagede.OfficeLine.Shared.Logger): conversions that take Nothing/DBNull as empty, logs to stderr.
Namespace Sagede.Core.Tools
    Public NotInheritable Class ConversionHelper
        Private Shared Function IsEmpty(value As Object) As Boolean
            Return value Is Nothing OrElse value Is DBNull.Value OrElse (TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value)))
        End Function

        Public Shared Shadows Function ToString(value As Object) As String
            Return If(value Is Nothing OrElse value Is DBNull.Value, "", Convert.ToString(value))
        End Function

        Public Shared Function ToInt32(value As Object) As Integer
            Return If(IsEmpty(value), 0, CInt(value))
        End Function

        Public Shared Function ToInt16(value As Object) As Short
            Return If(IsEmpty(value), 0S, CShort(value))
        End Function

        Public Shared Function ToDecimal(value As Object) As Decimal
            Return If(IsEmpty(value), 0D, CDec(value))
        End Function

        Public Shared Function ToDouble(value As Object) As Double
            Return If(IsEmpty(value), 0.0, CDbl(value))
        End Function

        Public Shared Function ToBoolean(value As Object) As Boolean
            Return Not IsEmpty(value) AndAlso CBool(value)
        End Function

        Public Shared Function ToDBBoolean(value As Object) As Short
            Return If(ToBoolean(value), -1S, 0S)
        End Function

        Public Shared Function ToDateTime(value As Object) As Date
            Return If(IsEmpty(value), Date.MinValue, CDate(value))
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
