' Holds the service configuration as XML-serializable properties, each with a default used when no
' file exists, and stores it as settings.xml in a folder under the machine-wide application data
' folder. LoadSettings is the entry point. It makes sure the folder exists and deserializes the
' file. On any failure it falls back to a fresh instance with defaults and writes that back, so a
' file exists afterwards. SaveSettings overwrites the whole file from the current instance. The
' Category and Description attributes annotate properties for component-model tools such as a
' property grid and do not change the XML.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The root element is named Settings rather than after the class, so renaming the class keeps
''' existing files readable; element names still follow property names.
''' </summary>
<XmlRoot("Settings")>
Public Class SettingsStore
    ''' <summary>
    ''' Appended to CommonApplicationData by both SettingsPath and LogPath, so settings and logs
    ''' share one base folder.
    ''' </summary>
    Public Const APPDATA_FOLDER_NAME As String = "Valtatia Pty Ltd\Line Queue Ticketing Service"

    <Category("Server")>
    <Description("The base URL to the Line Queue Ticketing web service.")>
    Public Property WebServiceBaseUrl As String = String.Empty

    <Category("Server")>
    <Description("The access key used to authenticate to the Line Queue Ticketing web service.")>
    Public Property WebServiceAccessKey As String = String.Empty

    <Category("Input")>
    <Description("The True, the specified serial port will be monitored for button presses.")>
    Public Property ButtonInputEnable As Boolean = True

    <Category("Input")>
    <Description("Which serial port to monitor for button presses.")>
    Public Property ButtonInputPort As String = String.Empty

    <Category("Input")>
    <Description("Which pin on the serial port to use as the button input pin.")>
    Public Property ButtonInputPin As SerialButtonPin

    <Category("Input")>
    <Description("The amount of time, in milliseconds, to ignore button presses after the initial press. Used to debounce the button input.")>
    Public Property ButtonInputDebounceTimeMs As Integer = 500

    <Category("Input")>
    <Description("When True, a connection to the web service will be maintained in order to receive button press notifications.")>
    Public Property HubEnabled As Boolean = False

    <Category("Input")>
    <Description("The SignalR hub endpoint URL to connect to.")>
    Public Property HubEndoint As String = String.Empty

    <Category("Input")>
    <Description("The SignalR hub name to connect to.")>
    Public Property HubName As String = "LineQueueTicketing"

    <Category("Printing")>
    <Description("The layout file to use for generating printed tickets.")>
    Public Property TicketLayoutFile As String = "TicketLayout.xml"

    <Category("Printing")>
    <Description("The print method to use when printing tickets. DirectSerial for a serial-connected receipt printer. WindowsRaw for a receipt printer installed as a Windows printer.")>
    Public Property TicketPrinterType As TicketPrinterType = TicketPrinterType.DirectSerial

    <Category("Printing")>
    <Description("The width, in dots/pixels, of the ticket printer.")>
    Public Property TicketPrinterWidth As Integer = 576

    <Category("Printing")>
    <Description("How many dot/pixel lines to feed after printing the ticket, before cutting the paper.")>
    Public Property TicketPrinterCutFeedDots As Integer = 30

    <Category("Printing")>
    <Description("The serial port to use for printing when printer mode is set to DirectSerial.")>
    Public Property TicketPrinterDirectSerialPort As String = String.Empty

    <Category("Printing")>
    <Description("The BAUD rate to use for printing when printer mode is set to DirectSerial.")>
    Public Property TicketPrinterDirectSerialBaud As Integer = 115200

    <Category("Printing")>
    <Description("The parity to use for printing when printer mode is set to DirectSerial.")>
    Public Property TicketPrinterDirectSerialParity As System.IO.Ports.Parity = System.IO.Ports.Parity.None

    <Category("Printing")>
    <Description("The number of data bits to use for printing when printer mode is set to DirectSerial.")>
    Public Property TicketPrinterDirectSerialDataBits As Integer = 8

    <Category("Printing")>
    <Description("The number of stop bits to use for printing when printer mode is set to DirectSerial.")>
    Public Property TicketPrinterDirectSerialStopBits As System.IO.Ports.StopBits = System.IO.Ports.StopBits.One

    <Category("Printing")>
    <Description("Flag to indicate the use for RTS/CTS handshaking for printing when printer mode is set to DirectSerial.")>
    Public Property TicketPrinterDirectSerialHandshakeRtsCts As Boolean = False

    <Category("Printing")>
    <Description("Flag to indicate the use for DSR/DTR handshaking for printing when printer mode is set to DirectSerial.")>
    Public Property TicketPrinterDirectSerialHandshakeDsrDtr As Boolean = False

    <Category("Printing")>
    <Description("Flag to indicate the use for XOn/XOff handshaking for printing when printer mode is set to DirectSerial.")>
    Public Property TicketPrinterDirectSerialHandshakeXOnXOff As Boolean = False

    <Category("Printing")>
    <Description("The printer name to use for printing when printer mode is set to WindowsRaw.")>
    Public Property TicketPrinterWindowsRawPrinterName As String = String.Empty

    Public Sub SaveSettings()
        ' Writes every public read/write instance property of this object; the shared path
        ' properties are not serialized.
        Dim fiFile As New FileInfo(SettingsFile)

        ' Create path if it doesn't exist
        If Not fiFile.Directory.Exists Then fiFile.Directory.Create

        ' Save settings
        Using fsFile As New FileStream(fiFile.FullName, FileMode.Create)
            Dim xsSerializer As New XmlSerializer(GetType(SettingsStore))

            xsSerializer.Serialize(fsFile, Me)
            fsFile.Flush()
            fsFile.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Recomputed on every read rather than cached.
    ''' </summary>
    Public Shared ReadOnly Property SettingsPath As String
        Get
            SettingsPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), APPDATA_FOLDER_NAME)
        End Get
    End Property

    Public Shared ReadOnly Property SettingsFile As String
        Get
            SettingsFile = Path.Combine(SettingsPath, "settings.xml")
        End Get
    End Property

    Public Shared ReadOnly Property LogPath As String
        Get
            ' Built from the same base as SettingsPath, with a "Logs" subfolder.
            LogPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), APPDATA_FOLDER_NAME, "Logs")
        End Get
    End Property

    Public Shared Function LoadSettings() As SettingsStore

        'Create settings path if it doesn't exist
        Try
            ' Failures here are swallowed; the load below then fails and the default save reports
            ' the problem instead.
            If Not Directory.Exists(SettingsPath) Then
                Directory.CreateDirectory(SettingsPath)
            End If
        Catch ex As Exception
        End Try

        ' Load settings
        Try
            ' Resolves to the private overload that takes a path.
            LoadSettings = LoadSettings(SettingsFile)
        Catch
            ' Any exception lands here, whether the file is missing or holds malformed XML. In
            ' both cases defaults are used and saved, replacing an unreadable file. The save is
            ' not guarded, so its own exception leaves this method.
            LoadSettings = New SettingsStore

            ' Save defaults
            LoadSettings.SaveSettings()
        End Try

    End Function

    Private Shared Function LoadSettings(strPath As String) As SettingsStore
        Dim fiFile As New FileInfo(strPath)

        ' Create path if it doesn't exist
        If Not fiFile.Directory.Exists Then fiFile.Directory.Create

        ' A missing file is reported as an exception so the public overload's Catch produces the
        ' defaults.
        If fiFile.Exists Then
            Using fsFile As New FileStream(fiFile.FullName, FileMode.Open, FileAccess.Read)
                Dim xsSerializer As New XmlSerializer(GetType(SettingsStore))

                ' The serializer constructs a new instance first, so properties absent from the
                ' file keep their initializer defaults.
                LoadSettings = xsSerializer.Deserialize(fsFile)
                fsFile.Close()
            End Using
        Else
            Throw New System.IO.FileNotFoundException("Settings file not found.", strPath)
        End If
    End Function
End Class
