' Lazily creates one shared logger for the MELTEDOR/Shopware category and forwards error and
' information messages to it.
Imports Sagede.Core.Logging
Friend Module TraceLog
    Private _logger As ILogger
    Private ReadOnly LockObject As New Object

    Friend ReadOnly Property Logger As ILogger
        Get
            SyncLock LockObject
                ' The lambda runs only while _logger is Nothing, so under the lock GetLogger is
                ' called once and cached.
                Return If(_logger, (Function()
                                        _logger = LogManager.GetLogger("MELTEDOR", "Shopware")
                                        Return _logger
                                    End Function)())
            End SyncLock
        End Get
    End Property
    Public Sub LogError(sError As String)
        Logger.LogError("" & sError & "")
    End Sub
    Public Sub LogInformation(sInfo As String)
        Logger.LogInformation(sInfo)
    End Sub
End Module
