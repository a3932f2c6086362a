' Stand-in for the maker's Valtatia.Logging library: passes each entry to every listener added.
Public NotInheritable Class Log

    Private Shared ReadOnly m_lstListeners As New List(Of ILogListener)

    Public Shared Sub AddListener(llListener As ILogListener)
        SyncLock m_lstListeners
            m_lstListeners.Add(llListener)
        End SyncLock
    End Sub

    Public Shared Sub RemoveListener(llListener As ILogListener)
        SyncLock m_lstListeners
            m_lstListeners.Remove(llListener)
        End SyncLock
    End Sub

    Public Shared Sub LogDebug(strMessage As String)
        Write(LogLevel.Debug, strMessage, Nothing)
    End Sub

    Public Shared Sub LogInfo(strMessage As String)
        Write(LogLevel.Info, strMessage, Nothing)
    End Sub

    Public Shared Sub LogWarning(strMessage As String)
        Write(LogLevel.Warning, strMessage, Nothing)
    End Sub

    Public Shared Sub LogError(strMessage As String, Optional exException As Exception = Nothing)
        Write(LogLevel.Error, strMessage, exException)
    End Sub

    Public Shared Sub LogFatal(strMessage As String, exException As Exception)
        Write(LogLevel.Fatal, strMessage, exException)
    End Sub

    Private Shared Sub Write(llLevel As LogLevel, strMessage As String, exException As Exception)
        Dim allListeners As ILogListener()
        SyncLock m_lstListeners
            allListeners = m_lstListeners.ToArray()
        End SyncLock
        For Each llListener As ILogListener In allListeners
            llListener.Write(llLevel, strMessage, exException)
        Next
    End Sub

    Private Sub New()
    End Sub

End Class
