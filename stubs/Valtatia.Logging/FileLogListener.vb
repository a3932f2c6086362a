' Stand-in for the maker's Valtatia.Logging library: appends entries at or above its level to
' "<name>.log" in its folder, one timestamped line each, with the exception after it.
Public Class FileLogListener
    Implements ILogListener

    Private ReadOnly m_llLevel As LogLevel
    Private ReadOnly m_strFile As String
    Private ReadOnly m_objSyncRoot As New Object

    Public Sub New(llLevel As LogLevel, strFolder As String, strName As String)
        m_llLevel = llLevel
        Directory.CreateDirectory(strFolder)
        m_strFile = Path.Combine(strFolder, strName & ".log")
    End Sub

    Public Sub Write(llLevel As LogLevel, strMessage As String, exException As Exception) Implements ILogListener.Write
        If llLevel < m_llLevel Then Return
        Dim strLine As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}", Date.Now, llLevel, strMessage)
        If exException IsNot Nothing Then strLine &= Environment.NewLine & exException.ToString()
        SyncLock m_objSyncRoot
            File.AppendAllText(m_strFile, strLine & Environment.NewLine)
        End SyncLock
    End Sub

End Class
