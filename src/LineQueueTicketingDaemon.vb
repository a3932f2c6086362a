Imports System.Timers
Imports Valtatia.Logging
Imports LineQueueTicketing.API
''' <summary>
''' This is the starting point for the LineQueueTicketing system.
''' It should be created by the service and stored as a class variable.
''' </summary>
Public Class LineQueueTicketingDaemon

    ''' <summary>
    ''' Guards the startup timer field and the attempt-in-progress and stopped flags, which the
    ''' timer's thread-pool Elapsed callbacks and StopService both touch.
    ''' </summary>
    Private m_objSyncRoot As New Object
    Private m_blnStarted As Boolean = False
    Private m_blnStopped As Boolean = False
    Private m_blnStartAttemptInProgress As Boolean = False
    Private WithEvents m_tStartupTimer As Timers.Timer ' Triggers when an attempted startup should be performed
    Private m_tcController As TicketingController

    ''' <summary>
    ''' Stops the service and cleans things up.
    ''' </summary>
    Public Sub StopService()

        Log.LogInfo("Stopping service")

        ' Stop the startup timer if we have one
        SyncLock m_objSyncRoot
            ' Stopping before disposing means no further ticks start new attempts. Clearing the
            ' field tells an in-flight attempt there is no timer left to stop, and the flag tells it
            ' to start nothing more.
            m_blnStopped = True
            If m_tStartupTimer IsNot Nothing Then
                m_tStartupTimer.Stop()
                m_tStartupTimer.Dispose()
                m_tStartupTimer = Nothing
            End If
        End SyncLock

        If m_tcController IsNot Nothing Then
            m_tcController.Dispose()
            m_tcController = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Deals with the daemon's periodic timer. This triggers when we need to make another attempt to start the daemon
    ''' </summary>
    ''' <param name="sender">The event sender</param>
    ''' <param name="e">Event arguments</param>
    Private Async Sub m_tStartupTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_tStartupTimer.Elapsed
        ' Check if we can start the daemon yet
        ' The purpose of this is to handle chicken-and-egg service startup scenarios where
        ' the database is not yet contactable at time of service startup, and cannot subscribe to events
        SyncLock m_objSyncRoot
            ' A previous attempt may still be waiting on the web service when the next tick
            ' arrives, so this tick is skipped rather than running a second attempt alongside it.
            If m_blnStartAttemptInProgress Then Return
            m_blnStartAttemptInProgress = True
        End SyncLock
        Try
            ' On a False result the timer keeps running, so the next tick retries.
            If Await TryStartAsync() Then
                ' Success; clean up
                SyncLock m_objSyncRoot
                    ' StopService may have disposed and cleared the timer while this attempt was
                    ' waiting, hence the null check.
                    If m_tStartupTimer IsNot Nothing Then
                        m_tStartupTimer.Stop()
                        m_tStartupTimer.Dispose()
                        m_tStartupTimer = Nothing
                    End If
                End SyncLock
            End If
        Catch
            ' Do nothing; we'll try again next time
        Finally
            ' Cleared in Finally so an exception cannot leave the flag set and block every later
            ' tick.
            SyncLock m_objSyncRoot
                m_blnStartAttemptInProgress = False
            End SyncLock
        End Try

    End Sub

    ''' <summary>
    ''' Tests the web service connection and starts the daemon if it succeeds
    ''' </summary>
    ''' <returns>True if the service managed to start or had already been started, false otherwise</returns>
    Private Async Function TryStartAsync() As Task(Of Boolean)

        ' A repeat call after success returns True without creating a second controller.
        If m_blnStarted Then Return True

        ' Before we attempt this, do a basic test to see if we can contact the server
        If Await TestWebServiceConnectionAsync() Then
            Log.LogInfo("Connected to web service, starting service daemon")
            ' We can, so let's make sure that the database is up and running
            Dim tcController As TicketingController
            Try
                ' Created only after the web service answers. If the constructor throws,
                ' m_blnStarted stays False and the caller retries later.
                tcController = New TicketingController
            Catch ex As Exception
                ' If this fails, then there must be something wrong with the database, so we'll try again
                Log.LogWarning(String.Format("Failed to start service daemon. {0}: {1}", ex.GetType.Name, ex.Message))
                Return False
            End Try
            SyncLock m_objSyncRoot
                ' If StopService ran while this attempt waited, it could not see this controller,
                ' so it is released here; otherwise StopService disposes it.
                If m_blnStopped Then
                    tcController.Dispose()
                    Return False
                End If
                m_tcController = tcController
            End SyncLock
            Log.LogInfo("Service daemon started, startup complete")
            m_blnStarted = True
            Return True
        Else
            ' Nope; do nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tests access to the web service. If we expect to be able to access it and it fails, we assume that it is not yet running and will try again
    ''' </summary>
    ''' <returns>True if the web service connection exists, false if it doesn't</returns>
    Private Async Function TestWebServiceConnectionAsync() As Task(Of Boolean)

        ' Any exception, including an unreachable host, counts as not connected, so the retry loop
        ' carries on instead of the service failing.
        Try
            Log.LogInfo(String.Format("Testing connecto to {0}...", Settings.WebServiceBaseUrl))
            Return Await New QueueApi(Settings.WebServiceBaseUrl, My.Computer.Name, Settings.WebServiceAccessKey).TestConnectionAsync
        Catch ex As Exception
            Log.LogInfo("Conenction failed")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Performs the initial startup tasks
    ''' </summary>
    Public Async Sub StartService()

        ' Attempt the initial start up
        Log.LogInfo("Attempting immediate start of service daemon")
        SyncLock m_objSyncRoot
            m_blnStopped = False
        End SyncLock
        ' An Async Sub returns to its caller at the first incomplete Await, so whoever calls
        ' StartService is not held up by the connection test.
        If Not Await TryStartAsync() Then
            ' Failed to start, start the periodic timer
            Log.LogWarning("Unable to start service daemon. Database may not be contactable yet. Service will retry periodically before starting daemon.")
            SyncLock m_objSyncRoot
                ' Interval is in milliseconds, so 10000 gives one attempt every 10 seconds.
                ' AutoReset defaults to True, so the timer keeps firing until it is stopped. No
                ' timer is started once StopService has run.
                If Not m_blnStopped Then
                    m_tStartupTimer = New Timers.Timer(10000)
                    m_tStartupTimer.Start()
                End If
            End SyncLock
        End If

    End Sub

End Class
