' Parses the process command line once, in the constructor, into a mode, a usage flag and a log
' level, read back through read-only properties. ParseOkay turns True only when every argument is
' consumed.
Imports Valtatia.Logging

Public Class CommandLineArgs
	Private _ParseOkay As Boolean
	Private _ShowUsage As Boolean = False

	Private _AppMode As AppMode = AppMode.Unspecified

	Private _LogLevel As LogLevel = LogLevel.Info
	Public ReadOnly Property ParseOkay() As Boolean
		Get
			Return _ParseOkay
		End Get
	End Property
	Public ReadOnly Property ShowUsage() As Boolean
		Get
			Return _ShowUsage
		End Get
	End Property
	Public ReadOnly Property AppMode() As AppMode
		Get
			Return _AppMode
		End Get
	End Property
	Public ReadOnly Property LogLevel() As LogLevel
		Get
			Return _LogLevel
		End Get
	End Property
	Public Sub New()
		Dim args() As String = System.Environment.GetCommandLineArgs()
		' Index 0 is the program path, so scanning starts at 1; unknown switches are ignored, and
		' the last mode switch wins, e.g. "-service /config" gives Config.
		For i As Integer = 1 To args.Length - 1
			Dim arg As String = args(i).ToLower()
			Select Case arg
				Case "-?", "/?"
					_ShowUsage = True
				Case "-service", "/service"
					_AppMode = AppMode.Service
				Case "-config", "/config"
					_AppMode = AppMode.Config
				Case "-debug", "/debug"
					_AppMode = AppMode.Debug
				Case "-start", "/start"
					_AppMode = AppMode.StartService
				Case "-stop", "/stop"
					_AppMode = AppMode.StopService
					
				Case "-loglevel", "/loglevel"
					If i + 1 < args.Length Then
						i += 1
						' The next argument is taken as the value; Enum.Parse ignores case and
						' throws for an undefined name.
						_LogLevel = [Enum].Parse(GetType(LogLevel), args(i), True)
					Else
						System.Console.Error.WriteLine("Missing argument to command line switch ""LogLevel"".")
						' Returning here leaves _ParseOkay False.
						Return
					End If
				Case Else
			End Select
		Next
		_ParseOkay = True
	End Sub

End Class
