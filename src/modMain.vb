Imports Valtatia.Logging
Imports System.ServiceProcess
''' <summary>
''' Provides the main entry point for the application
''' </summary>
Module modMain

    Private m_fllFileLog As FileLogListener
    Public Property Settings As SettingsStore

    <MTAThread>
    Public Sub Main()

        ' Parse our command line arguments
        Dim clArgs As New CommandLineArgs()
        ' Parse errors and an explicit usage request both end here, before logging is set up, so
        ' nothing is written to the log file.
        If clArgs.ParseOkay = False OrElse clArgs.ShowUsage Then
            ShowUsage()
            Return
        End If

        ' Set up logging
        m_fllFileLog = New FileLogListener(clArgs.LogLevel, SettingsStore.LogPath, "Log")
        ' Registered before settings are loaded, so a load failure and the chosen mode are both
        ' recorded.
        Log.AddListener(m_fllFileLog)
        Log.LogInfo("Line Queue Ticketing Service is starting up.")
        Log.LogInfo("Version: " & My.Application.Info.Version.ToString())
        Log.LogInfo("Command line arguments: " & String.Join(" ", Environment.GetCommandLineArgs()))

        ' Load our settings
        Try
            Settings = SettingsStore.LoadSettings()
        Catch ex As Exception
            ' File is inaccessible or invalid. Reset settings
            Settings = New SettingsStore()
            ' The defaults are written straight back so the next run finds a file it can load. A
            ' file that can't be written either leaves this run on the defaults alone.
            Try
                Settings.SaveSettings()
            Catch
            End Try
            Log.LogWarning("Settings failed to load and have been reset")
        End Try

        Try

            ' Process our command line arguments
            Select Case clArgs.AppMode

                ' Running with no mode on the command line falls into service mode, matching the
                ' usage text.
                Case AppMode.Unspecified, AppMode.Service

                    ' Start as a Windows Service
                    If Not String.IsNullOrEmpty(Settings.WebServiceBaseUrl) Then
                        ' Without a base URL the daemon could never pass its connection test, so
                        ' the service is not run at all.
                        Log.LogInfo("Starting in Windows Service mode.")
                        ' ServiceBase.Run blocks until the service control manager has stopped the
                        ' service.
                        ServiceBase.Run(New ServiceBase() {New TicketingService})
                    Else
                        Log.LogError("Attempted to start as Windows service, but web service base URL has not been set. Run the configuration shortcut before attempting to start this service.")
                    End If
                    ' TicketingService won't be updated from now on, so at this point we can be confident that everything within it 
                    ' has been disposed. All buttons on the UI now call through to a ServiceManager that manipulates the Windows Service to call
                    ' the above routine, keeping things nice and tidy.

                Case AppMode.Config

                    ' Display the configuration dialog
                    Application.EnableVisualStyles()
                    Log.LogInfo("Opening configuration form...")
                    ' Application.Run blocks until the form closes, and Using disposes it
                    ' afterwards.
                    Using fConfig As New frmConfig
                        Application.Run(fConfig)
                    End Using

                Case AppMode.Debug

                    ' Display the debug dialog, wrapped in a TicketingService for managing things
                    Application.EnableVisualStyles()
                    If String.IsNullOrEmpty(Settings.WebServiceBaseUrl) Then
                        ' Can't do anything here, the web service URL is unspecified
                        ' Check if we want to run the configuration first
                        Log.LogWarning("Opening in debug mode, but web service base URL has not been set")
                        ' Answering No, or closing the config dialog without OK, leaves the URL
                        ' unset. Exit Select then skips the debug console, and Main goes on to the
                        ' shutdown message.
                        If MessageBox.Show("Web service base URL has not been set. Do you want to run the config first?", "Line Queue Ticketing Service",
                                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                            ' Running the configuration first plz
                            Using fConfig As New frmConfig
                                If fConfig.ShowDialog() <> DialogResult.OK Then Exit Select
                            End Using
                        Else
                            ' Nope, don't set up the config first
                            Exit Select
                        End If
                    End If
                    ' NOTE: the debug button on the config screen works by loading the config screen, then loading the debug screen inside it
                    ' That means we never go through this process of setting up the service debug screen from the above line.
                    Log.LogInfo("Opening debug console...")
                    Using fDebug As New frmDebug()
                        Application.Run(fDebug)
                    End Using

                Case AppMode.StartService

                    ' Make sure we start the service
                    Application.EnableVisualStyles()
                    ' If already administrator, this shows the start form directly. Otherwise it
                    ' launches an elevated copy and returns.
                    ServiceManager.StartService()

                Case AppMode.StopService

                    ' Make sure we stop the service
                    Application.EnableVisualStyles()
                    ServiceManager.StopService()

            End Select

        Catch ex As Exception
            ' An unhandled exception in any mode is logged as fatal, and Main still reaches the
            ' shutdown message.
            Log.LogFatal("Fatal error caught in Main()", ex)
        End Try

        ' Clean up
        Log.LogInfo("Line Queue Ticketing Service has shut down.")

    End Sub

    ''' <summary>
    ''' Shows the usage for this application
    ''' </summary>
    Private Sub ShowUsage()

        Console.WriteLine("Line Queue Ticketing Service version " & My.Application.Info.Version.ToString())
        Console.WriteLine("Provides a customer interface to the Line Queue Ticketing system.")
        Console.WriteLine()
        Console.WriteLine("Usage:")
        Console.WriteLine("    LineQueueTicketingService.exe [-service|-config|-debug] [-loglevel <level>]")
        Console.WriteLine()
        Console.WriteLine("Command line options:")
        Console.WriteLine("    -service                 Start as a Windows service [default]")
        Console.WriteLine("    -config                  Show configuration dialog")
        Console.WriteLine("    -debug                   Show debug dialog")
        Console.WriteLine("    -loglevel <level>        Sets logging level (Debug/Info/Warning/Error/Fatal)")
        Console.WriteLine()
        Console.WriteLine("Executing this application without selecting a mode will start in service mode.")

    End Sub

End Module
