Option Explicit On
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Collections
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports System.Threading
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Media
Imports System.Security.Cryptography
Imports System.Math
Imports GyroRemote_Server_WPF.NetWorkAdapter
Imports System.Net.NetworkInformation
Imports System.Windows.Forms
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports SendInput
Imports System.Xml

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Single UDP socket that receives every command and sends every reply.
    ''' </summary>
    Private udpSocket As Socket
    ''' <summary>
    ''' Shared by every pending BeginReceiveFrom; DoReceiveFrom copies the received bytes out before
    ''' re-arming, because the next datagram overwrites this buffer.
    ''' </summary>
    Private receiveBuffer As Byte()
    ''' <summary>
    ''' Endpoint of the most recent accepted datagram. processMessage updates it, and the audio
    ''' status, system info and window list sends all reply to it; bindSocket seeds it with the
    ''' local any-address endpoint.
    ''' </summary>
    Private sender As EndPoint
    ''' <summary>
    ''' Local endpoint the socket is actually bound to; port_TextBoxTextChanged compares its port
    ''' with the saved setting.
    ''' </summary>
    Private remote As IPEndPoint
    Private socketThread As Thread
    ''' <summary>
    ''' Six bytes of the chosen adapter's physical address, appended to every ping reply; left at
    ''' its initial bytes if getNetworkInformation chooses no adapter.
    ''' </summary>
    Private mac As Byte() = New Byte(5) {}
    Private trayNotifyIcon As NotifyIcon
    Private memoryInfo As New Microsoft.VisualBasic.Devices.ComputerInfo
    ''' <summary>
    ''' Both counters are read once per systemTimer tick; the disk value is clamped to 100 there.
    ''' </summary>
    Private cpuPerformanceCounter As New PerformanceCounter("Processor", "% Processor Time", "_Total")
    Private ioPerformanceCounter As New PerformanceCounter("PhysicalDisk", "% Disk Time", "_Total")
    ''' <summary>
    ''' Created only when getNetworkInformation matches a Network Interface counter instance to the
    ''' active adapter; while these stay Nothing, systemTimerTick reports speeds of 0.
    ''' </summary>
    Private downloadPerformanceCounter As PerformanceCounter
    Private uploadPerformanceCounter As PerformanceCounter
    Private networkInterfaceName As String
    Private networkInterfaceDescription As String
    Private isCustomCursorEnabled As Boolean

    ''' <summary>
    ''' Refreshes the yaw and pitch labels every 200 ms.
    ''' </summary>
    Private WithEvents mainTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Ticks once a second and switches between custom and default cursors depending on whether
    ''' lastPosition changed since the previous tick.
    ''' </summary>
    Private WithEvents movementTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Snapshot of lastPosition taken at the previous movementTimer tick.
    ''' </summary>
    Private movementPosition As Point
    Private isMoving As Boolean

    ''' <summary>
    ''' Default multimedia render endpoint, used to set the volume and to read volume, peak level
    ''' and mute state.
    ''' </summary>
    Private device As CoreAudioApi.MMDevice

    ''' <summary>
    ''' audioTimer and systemTimer are started and stopped by client commands and moveTimer by
    ''' dragging the title bar; bindTimers only sets their intervals.
    ''' </summary>
    Private WithEvents audioTimer, systemTimer, moveTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Offset of the cursor from the window's top-left corner, captured when a drag starts.
    ''' </summary>
    Private moveDif As Point
    Private wait As Boolean
    ''' <summary>
    ''' Last orientation sample from a position command, X yaw and Y pitch in degrees. The value
    ''' (0,0) means there is no reference yet, and clearValues restores it.
    ''' </summary>
    Private lastPosition As Point
    Private multiplier As Integer
    Private zeroYaw As Integer
    ''' <summary>
    ''' Magnifier process started by the first miscMagnify command and reused by later ones to
    ''' toggle it.
    ''' </summary>
    Private magnifyProcess As Process
    ''' <summary>
    ''' Address that last passed connect. Every command except ping and connect is dropped unless it
    ''' comes from this address; while it is Nothing, all such commands are dropped.
    ''' </summary>
    Private connectedAddress As IPAddress

    Declare Sub mouse_event Lib "user32" Alias "mouse_event" (ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
    Declare Sub keybd_event Lib "user32.dll" Alias "keybd_event" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
    Private Declare Function LockWorkStation Lib "user32.dll" Alias _
      "LockWorkStation" () As Boolean

    Private Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr,
            ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

    Private Const SPI_SETCURSORS As Integer = &H57
    Private Const SPIF_UPDATEINIFILE As Integer = 1
    Private Const SPIF_SENDCHANGE As Integer = 2
    ''' <summary>
    ''' Pointer gain for relative moves: a 3 degree turn moves the pointer 60 pixels.
    ''' </summary>
    Private Const pixelsPerDegree As Integer = 20

    ''' <summary>
    ''' Filled by GetWindowPlacement in the windowSwitchTo handler, where only showCmd is read;
    ''' Length must be set to the structure size before the call.
    ''' </summary>
    Private Structure WINDOWPLACEMENT
        Public Length As Integer
        Public flags As Integer
        Public showCmd As Integer
        Public ptMinPosition As Point
        Public ptMaxPosition As Point
        Public rcNormalPosition As Rect
    End Structure

    ''' <summary>
    ''' Filled once by getNetworkInformation with every interface the system reports.
    ''' </summary>
    Private adapterList As New List(Of NetWorkAdapter)

    ''' <summary>
    ''' Downloads update installers; downloadCompleted handles its completion event.
    ''' </summary>
    Private WithEvents Downloadclient As New Net.WebClient
    Private latestUpdateURL As String
    Private latestUpdateFileName As String

    <DllImport("user32.dll")>
    Public Shared Function SystemParametersInfo(ByVal uiAction As UInteger, ByVal uiParam As UInteger, ByVal pvParam As UInteger, ByVal fWinIni As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Signature used to hand a received datagram and its sender from the socket callback thread to
    ''' processMessage on the UI thread through Dispatcher.Invoke.
    ''' </summary>
    Public Delegate Sub CommandCallback(ByVal command As Byte(), ByVal sender As EndPoint)
    Public Delegate Sub CustomCommandCallback(ByVal command As Integer)

    Private processMessageCallback As CommandCallback = AddressOf processMessage
    ''' <summary>
    ''' True once the saved default cursors are in place. It starts False, so changeCursor does
    ''' nothing until changeCursorToDefault has run once; the first movementTimer tick, with nothing
    ''' moved yet, does that.
    ''' </summary>
    Private isCursorDefault As Boolean

    ''' <summary>
    ''' Packets of the last window list, start and stop markers included, kept so
    ''' windowListRetransmit can resend them without rebuilding.
    ''' </summary>
    Private windowList As New List(Of Byte())

    Private Declare Auto Function FindWindow Lib "user32.dll" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Private Declare Function ShowWindow Lib "user32.dll" ( _
     ByVal hWnd As System.IntPtr, ByVal nCmdShow As Integer) _
       As Boolean
    Private Declare Function GetWindowPlacement Lib "user32" (ByVal _
    hwnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Integer

    ''' <summary>
    ''' The first byte of every datagram, in both directions, selects the command; processMessage
    ''' switches on it and replies reuse the same value as their own first byte.
    ''' </summary>
    Public Enum commandValues
        clearValues = 255
        position = 1
        mouseEvent = 2
        scrollEvent = 3
        keyEvent = 4
        customEvent = 5
        setStatus = 6
        sysinfoEvent = 7
        startWindowListBroadcast = 8
        stopWindowListBroadcast = 9
        windowListItem = 10
        windowListRetransmit = 11
        windowSwitchTo = 12
        ping = 253
        connect = 254
    End Enum

    ''' <summary>
    ''' Second byte of a customEvent datagram, dispatched by processCustomCommand; mediaVolStatus is
    ''' also the second byte of the volume status packet the server sends.
    ''' </summary>
    Public Enum customEvents
        showSettings = 1
        mediaBack = 2
        mediaForward = 3
        mediaPlayPause = 4
        mediaStop = 5
        mediaMute = 6
        mediaVolDown = 7
        mediaVolUp = 8
        mediaVolStatusStart = 9
        mediaVolStatusStop = &H10
        mediaVolStatus = &H11
        energyHibernate = &H50
        energyRestart = &H51
        energyShutdown = &H52
        energyMonitorOff = &H53
        energyMonotorOn = &H54
        energyStandby = &H55
        energyLock = &H56
        energyLogout = &H57
        miscMagnify = &HA0
    End Enum

    ''' <summary>
    ''' Values 1 and 2 in the second byte start and stop the periodic report; sysinfoStatus marks
    ''' the report packet itself.
    ''' </summary>
    Public Enum sysinfoEvents
        sysinfoStart = 1
        sysinfoStop
        sysinfoStatus
    End Enum

    ''' <summary>
    ''' Flag values for mouse_event. The mouseEvent command passes its second byte straight through
    ''' as these flags, so a client sends 2 and then 4 for a left click.
    ''' </summary>
    Public Enum mouseEvents
        LEFTDOWN = &H2
        LEFTUP = &H4
        MIDDLEDOWN = &H20
        MIDDLEUP = &H40
        RIGHTDOWN = &H8
        RIGHTUP = &H10
        WHEEL = &H800
        XDOWN = &H80
        XUP = &H100
        ABSOLUTE = &H8000
        MOVE = &H1
    End Enum

    ''' <summary>
    ''' Ordered to match the Updates_ComboBox items, because drawUpdateGUI compares SelectedIndex
    ''' with these values.
    ''' </summary>
    Public Enum UpdateStates
        auto
        manual
        disabled
    End Enum

    ''' <summary>
    ''' Runs the startup sequence once the window content is rendered, appending a timestamped step
    ''' to Application.errorLog before each step. The order matters: settings fill the port box that
    ''' createNotifyIcon reads, the tray icon must exist before update balloons and before
    ''' getNetworkInformation writes its tooltip, and the socket is bound last so no command arrives
    ''' before the audio device and timers exist.
    ''' </summary>
    Private Sub WindowActivated() Handles Me.ContentRendered

        Version_TextBlock.Text = Version_TextBlock.Text & Assembly.GetEntryAssembly().GetName().Version.ToString()

        ' Assigning rather than appending starts a fresh log for this run.
        Application.errorLog = DateTime.UtcNow.ToString & ": Loading settings"
        loadlocalsettings()

        Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Create notifyicon"
        createNotifyIcon()

        Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Loading update information..."

        ' A failed update check, such as an unreachable server or an unreadable update list, is
        ' reported as a balloon and startup continues.
        Try
            drawUpdateGUI()
        Catch ex As Exception
            trayNotifyIcon.BalloonTipTitle = "Update error!"
            trayNotifyIcon.BalloonTipText = "An error occured on loading update information."
            trayNotifyIcon.ShowBalloonTip(10000)
        End Try


        Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Loading network information..."
        getNetworkInformation()

        Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Initialize audio device..."
        Dim enumerator As New CoreAudioApi.MMDeviceEnumerator()
        device = enumerator.GetDefaultAudioEndpoint(CoreAudioApi.EDataFlow.eRender, CoreAudioApi.ERole.eMultimedia)

        Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Bind timers..."
        bindTimers()

        Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Bind socket..."
        bindSocket()

        Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Init sucessfull!"

    End Sub

    ''' <summary>
    ''' On the first run the settings are upgraded, the flag is cleared and the window is shown at
    ''' the tray corner; later runs start hidden and are reached through the tray icon.
    ''' </summary>
    Private Sub loadlocalsettings()
        If My.MySettings.Default.FirstRun Then
            My.MySettings.Default.Upgrade()
            My.MySettings.Default.FirstRun = False
            My.MySettings.Default.Save()
            open_ToolstripMenuItemClick()
        Else
            Me.Hide()
        End If

        ' Setting these controls fires their change handlers, which save the same values back.
        ' Updates_ComboBox's handler skips drawUpdateGUI here because the tray icon does not exist
        ' yet, and the port handler's comparison runs inside its Try because remote is still
        ' Nothing.
        Autorun_CheckBox.IsChecked = My.MySettings.Default.Autorun
        Password_CheckBox.IsChecked = My.MySettings.Default.IsPasswordEnabled
        Password_TextBox.Password = My.MySettings.Default.Password
        Updates_ComboBox.SelectedIndex = My.MySettings.Default.updates

        Port_TextBox.Text = My.MySettings.Default.Port

        My.MySettings.Default.Save()
    End Sub

    ''' <summary>
    ''' Records every network interface with its IPv4 and IPv6 addresses, picks the adapter shown in
    ''' the window and tray tooltip, and attaches throughput counters to it.
    ''' </summary>
    Private Sub getNetworkInformation()

        Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Reading network adapters..."

        For Each Nic As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            Dim adapteripv4List As New List(Of IPAddress)
            For ipv4 As Integer = 0 To Nic.GetIPProperties().UnicastAddresses.Count - 1
                If (Nic.GetIPProperties().UnicastAddresses(ipv4).Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork) Then
                    adapteripv4List.Add(Nic.GetIPProperties().UnicastAddresses(ipv4).Address)
                End If
            Next

            Dim adapteripv6List As New List(Of IPAddress)
            For ipv6 As Integer = 0 To Nic.GetIPProperties().UnicastAddresses.Count - 1
                If (Nic.GetIPProperties().UnicastAddresses(ipv6).Address.AddressFamily = Net.Sockets.AddressFamily.InterNetworkV6) Then
                    adapteripv6List.Add(Nic.GetIPProperties().UnicastAddresses(ipv6).Address)
                End If
            Next

            adapterList.Add(New NetWorkAdapter(Nic.Id, Nic.Name, Nic.Description, Nic.GetIPProperties().GatewayAddresses, Nic.GetPhysicalAddress(), adapteripv4List, adapteripv6List, Nic.Speed, Nic.OperationalStatus))

        Next

        Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Get active adapter..."

        ' Picks the first adapter owning an address containing "192.168." whose name lacks
        ' "VMWare". If only VMWare adapters match, the last one matched stays active. Each match
        ' rewrites the IP label, tooltip and mac field, so these end up belonging to the chosen
        ' adapter.
        Dim activeAdapter As NetWorkAdapter = Nothing
        For Each adapter As NetWorkAdapter In adapterList
            For Each adress As IPAddress In adapter.IPv4Adresses
                If adress.ToString.Contains("192.168.") Then
                    IP_Label.Content = adress.ToString
                    trayNotifyIcon.Text = adress.ToString & ":" & Port_TextBox.Text
                    mac = adapter.Mac.GetAddressBytes()
                    For i As Integer = 0 To mac.Count - 1
                        ' Each byte becomes two uppercase hex digits followed by a colon, except
                        ' the last, giving for example 0A:1B:2C:3D:4E:5F.
                        Mac_Label.Content += If(i = mac.Count - 1, Hex(mac(i)).PadLeft(2, "0"c), Hex(mac(i)).PadLeft(2, "0"c) & ":")
                    Next
                    activeAdapter = adapter

                    ' An adapter whose name contains VMWare is kept only as a fallback, and the
                    ' search goes on.
                    If activeAdapter.Name.Contains("VMWare") Then
                    Else
                        Exit For
                    End If

                End If


            Next

            ' Leaves the outer loop only once a non-VMWare adapter has been chosen.
            If activeAdapter IsNot Nothing AndAlso Not activeAdapter.Name.Contains("VMWare") Then Exit For
        Next

        Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Active adapter is " & If(activeAdapter Is Nothing, "NULL", activeAdapter.Name & ", " & activeAdapter.IPv4Adresses.FirstOrDefault.ToString)

        If Not activeAdapter Is Nothing Then

            Application.errorLog &= vbCrLf & DateTime.UtcNow.ToString & ": Initialize performance counter for current adapter..."

            Dim category As New System.Diagnostics.PerformanceCounterCategory("Network Interface")
            Dim counterlist As String()
            counterlist = category.GetInstanceNames()

            ' Counter instance names need not equal the adapter name, so an instance is accepted
            ' when it contains, or is contained in, the adapter name or its description. The first
            ' accepted instance gets both counters and the method returns.
            For i As Integer = 0 To counterlist.Count - 1
                If Not counterlist(i).Contains(activeAdapter.Name) Then
                    If counterlist(i).Contains(activeAdapter.Description) Then
                    ElseIf activeAdapter.Name.Contains(counterlist(i)) Then
                    ElseIf Not activeAdapter.Description.Contains(counterlist(i)) Then
                        Continue For
                    End If
                End If

                downloadPerformanceCounter = New PerformanceCounter("Network Interface", "Bytes Received/sec", counterlist(i))
                uploadPerformanceCounter = New PerformanceCounter("Network Interface", "Bytes Sent/sec", counterlist(i))

                Exit Sub
            Next

        End If

    End Sub

    ''' <summary>
    ''' Creates the tray icon with Open and Exit server menu entries, with a left click handled by
    ''' trayIconClick. The address part of the tooltip is still empty here; getNetworkInformation
    ''' replaces the text with the chosen IP and port.
    ''' </summary>
    Private Sub createNotifyIcon()
        Me.trayNotifyIcon = New NotifyIcon()
        Me.trayNotifyIcon.Icon = New System.Drawing.Icon(System.Windows.Application.GetResourceStream(New Uri("/GyroRemote-Server;component/Assets/icon_server.ico", UriKind.Relative)).Stream)
        Me.trayNotifyIcon.Visible = True
        Me.trayNotifyIcon.Text = "GyroRemote - Server" & vbCrLf & Me.IP_Label.Content & ":" & Me.Port_TextBox.Text

        Dim contentMenu As New ContextMenuStrip
        contentMenu.LayoutStyle = ToolStripLayoutStyle.Table
        contentMenu.Items.Add(New System.Windows.Forms.ToolStripMenuItem("Open", Nothing, AddressOf Me.open_ToolstripMenuItemClick))
        contentMenu.Items.Add(New System.Windows.Forms.ToolStripSeparator)
        contentMenu.Items.Add(New System.Windows.Forms.ToolStripMenuItem("Exit server", Nothing, AddressOf Me.exit_ButtonClick))

        Me.trayNotifyIcon.ContextMenuStrip = contentMenu

        AddHandler Me.trayNotifyIcon.Click, AddressOf Me.trayIconClick
    End Sub

    ''' <summary>
    ''' Starts only the label timer and the cursor timer; the other timers are started on demand by
    ''' client commands or dragging.
    ''' </summary>
    Private Sub bindTimers()
        mainTimer.Interval = 200
        mainTimer.Start()

        movementTimer = New System.Windows.Forms.Timer
        movementTimer.Interval = 1000
        movementTimer.Start()

        audioTimer.Interval = 100
        systemTimer.Interval = 1000
        moveTimer.Interval = 25
    End Sub

    ''' <summary>
    ''' Binds a UDP socket on all IPv4 interfaces, starting at the saved port and trying the next
    ''' port after each failed bind. A port that differs from the saved one is saved and shown, then
    ''' the first asynchronous receive is started.
    ''' </summary>
    Private Sub bindSocket()
        udpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        remote = New IPEndPoint(IPAddress.Any, My.MySettings.Default.Port)
        Me.sender = remote

        Dim port As String
        port = My.MySettings.Default.Port
        While True
            Try
                udpSocket.Bind(remote) 'Verbinden

                If port <> My.MySettings.Default.Port Then
                    My.MySettings.Default.Port = port
                    Port_TextBox.Text = My.MySettings.Default.Port
                    My.MySettings.Default.Save()
                End If
                Exit While
            Catch ex As Exception
                ' port is a String, so this adds numerically and stores the text back: "9000"
                ' becomes "9001".
                port += 1
                remote = New IPEndPoint(IPAddress.Any, port)
            End Try
        End While


        ' A 1024-byte buffer shared by all receives; from here the receive loop continues in
        ' DoReceiveFrom, which re-arms itself.
        ReDim receiveBuffer(1023) 'Puffer reservieren
        Dim sender As EndPoint = New IPEndPoint(IPAddress.Any, 0) 'Sender mit {0.0.0.0:0} initialisieren 
        udpSocket.BeginReceiveFrom(receiveBuffer, 0, receiveBuffer.Length, SocketFlags.None, sender, AddressOf DoReceiveFrom, udpSocket) 'Daten empfangen

    End Sub

    ''' <summary>
    ''' Writes a byte array to a file; changeCursor calls it only when the target file is absent.
    ''' </summary>
    Public Sub SaveResourcesFile(ByVal element As Byte(), ByVal path As String)
        Dim fs As New FileStream(path, FileMode.OpenOrCreate)
        Dim bw As New BinaryWriter(fs)

        bw.Write(element)
        bw.Close()
        fs.Close()

    End Sub

    ''' <summary>
    ''' auto downloads and installs a newer build without asking; manual shows a balloon and the
    ''' update button only when a newer build exists; disabled always shows the button, which opens
    ''' the download page.
    ''' </summary>
    Private Sub drawUpdateGUI()
        Select Case Updates_ComboBox.SelectedIndex
            Case UpdateStates.auto
                Update_Button.Visibility = Windows.Visibility.Collapsed
                If checkForUpdates() Then
                    installUpdates(latestUpdateURL)
                End If
            Case UpdateStates.manual
                If checkForUpdates() Then
                    trayNotifyIcon.BalloonTipTitle = "Update available!"
                    trayNotifyIcon.BalloonTipText = "An update for GyroRemote is available and ready for installation."
                    trayNotifyIcon.ShowBalloonTip(10000)
                    Update_Button.Visibility = Windows.Visibility.Visible
                Else
                    Update_Button.Visibility = Windows.Visibility.Collapsed
                End If
            Case UpdateStates.disabled
                Update_Button.Visibility = Windows.Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' check if there is a newer build available
    ''' </summary>
    ''' <returns>true if there is an update available</returns>
    Private Function checkForUpdates() As Boolean
        ' Without an internet connection the check ends early and reports no update.
        If Not InternetChecker.IsConnectedToInternet Then Return False

        Dim updateXml As New System.Xml.XmlDocument
        Dim readerSettings As New XmlReaderSettings
        readerSettings.DtdProcessing = DtdProcessing.Ignore
        Using reader As XmlReader = XmlReader.Create("https://downloads.example/gyroremote/updates/listfiles.php", readerSettings)
            updateXml.Load(reader)
        End Using

        Dim updatePath As String
        Dim filename As String

        ' The download URL is the path attribute plus the data attribute of the last entry under
        ' files, which is taken as the newest build.
        updatePath = updateXml.SelectSingleNode("/update/path").Attributes("data").InnerText
        filename = updateXml.SelectSingleNode("/update/files").ChildNodes.Item(updateXml.SelectSingleNode("/update/files").ChildNodes.Count - 1).Attributes("data").InnerText

        latestUpdateURL = updatePath & filename
        latestUpdateFileName = filename

        If My.Application.Info.Version < New Version(filename.Split("_"c)(1).Replace(".exe", "")) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Starts an asynchronous download into the temp folder under the listed file name;
    ''' downloadCompleted continues once it finishes.
    ''' </summary>
    Private Sub installUpdates(ByVal url As String)
        Dim tempPath As String
        tempPath = System.IO.Path.GetTempPath
        Downloadclient.DownloadFileAsync(New Uri(url), tempPath & latestUpdateFileName)
    End Sub

    ''' <summary>
    ''' A cancelled or failed download does nothing. Otherwise the installer next to this executable
    ''' is started hidden with the current and the downloaded paths, and the server exits so its
    ''' file can be replaced.
    ''' </summary>
    Private Sub downloadCompleted(sender As Object, e As AsyncCompletedEventArgs) Handles Downloadclient.DownloadFileCompleted
        If e.Cancelled = True OrElse e.Error IsNot Nothing Then Exit Sub

        Dim Installer As String = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\GyroRemote Installer.exe"
        Dim psi As New ProcessStartInfo(Installer, "-old """ & Process.GetCurrentProcess().MainModule.FileName & """ -new """ & System.IO.Path.GetTempPath & latestUpdateFileName & """")
        psi.CreateNoWindow = True
        psi.WindowStyle = ProcessWindowStyle.Hidden
        Process.Start(psi)

        exit_ButtonClick()
    End Sub

    ''' <summary>
    ''' Redraws the update state only after startup has created the tray icon, then saves the chosen
    ''' index.
    ''' </summary>
    Private Sub Updates_ComboBoxSelectionChanged() Handles Updates_ComboBox.SelectionChanged
        Try
            If Me.IsLoaded AndAlso trayNotifyIcon IsNot Nothing Then drawUpdateGUI()
        Catch ex As Exception
            trayNotifyIcon.BalloonTipTitle = "Update error!"
            trayNotifyIcon.BalloonTipText = "An error occured on loading update information."
            trayNotifyIcon.ShowBalloonTip(10000)
        End Try

        My.MySettings.Default.updates = Updates_ComboBox.SelectedIndex
        My.MySettings.Default.Save()
    End Sub

    Private Sub Update_ButtonClick() Handles Update_Button.Click
        Process.Start("http://gyroremote.downloads.example/downloads.php")
    End Sub

    ''' <summary>
    ''' Remembers where inside the window the title bar was grabbed, then moveTimer follows the
    ''' cursor every 25 ms.
    ''' </summary>
    Private Sub dragStart() Handles title_Frame.MouseDown
        moveDif = New Point(System.Windows.Forms.Cursor.Position.X - Left, System.Windows.Forms.Cursor.Position.Y - Top)
        moveTimer.Start()
    End Sub

    ''' <summary>
    ''' Saving the position lets trayIconClick reopen the window where it was left.
    ''' </summary>
    Private Sub dragStop() Handles title_Frame.MouseUp
        moveTimer.Stop()
        My.MySettings.Default.posX = Left
        My.MySettings.Default.posY = Top
        My.MySettings.Default.Save()
    End Sub

    ''' <summary>
    ''' Keeps the grab offset constant, so the window moves with the cursor.
    ''' </summary>
    Private Sub moveTimerTick() Handles moveTimer.Tick
        Me.Left = System.Windows.Forms.Cursor.Position.X - moveDif.X
        Me.Top = System.Windows.Forms.Cursor.Position.Y - moveDif.Y
    End Sub

    ''' <summary>
    ''' Completes one receive on a thread-pool thread, starts the next receive, then passes the
    ''' datagram to processMessage on the UI thread. Only one receive is pending at a time, so each
    ''' path below must re-arm the socket, except the one where it has been disposed.
    ''' </summary>
    Private Sub DoReceiveFrom(ByVal iar As IAsyncResult)
        ' ObjectDisposedException, raised once exit_ButtonClick has closed the socket, ends the
        ' loop without re-arming.
        Try

            Dim recvSock As Socket = CType(iar.AsyncState, Socket)
            Dim sender As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim recv As Integer
            Try
                recv = recvSock.EndReceiveFrom(iar, sender)
            Catch ex As SocketException
                ' On a socket error the datagram is dropped and the next receive is still started,
                ' so the loop keeps running.
                udpSocket.BeginReceiveFrom(receiveBuffer, 0, receiveBuffer.Length, SocketFlags.None, New IPEndPoint(IPAddress.Any, 0), AddressOf DoReceiveFrom, udpSocket)
                Return
            End Try

            ' Copy first: the BeginReceiveFrom below reuses receiveBuffer, and a datagram arriving
            ' before processMessage runs would overwrite it.
            Dim data As Byte() = New Byte(recv - 1) {}
            Array.Copy(receiveBuffer, data, recv)

            Dim rsender As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            ' Re-arming before the blocking Dispatcher.Invoke lets the next datagram be received
            ' while the UI thread handles this one.
            udpSocket.BeginReceiveFrom(receiveBuffer, 0, receiveBuffer.Length, SocketFlags.None, rsender, AddressOf DoReceiveFrom, udpSocket)

            ' Invoke blocks until processMessage finishes, so all command handling and replies
            ' happen on the UI thread.
            Dispatcher.Invoke(processMessageCallback, data, sender)

        Catch ex As ObjectDisposedException

        End Try

    End Sub


    ''' <summary>
    ''' Dispatches one datagram by its first byte. Empty datagrams are ignored, and handlers that
    ''' need more bytes than were received leave the Select without acting.
    ''' </summary>
    Private Sub processMessage(ByVal command As Byte(), sender As EndPoint)
        If command.Length = 0 Then Return
        ' ping and connect are accepted from any address; every other command needs the sender's
        ' address to equal connectedAddress.
        If command(0) <> commandValues.ping AndAlso command(0) <> commandValues.connect AndAlso Not CType(sender, IPEndPoint).Address.Equals(connectedAddress) Then Return
        ' Replies from the timers and the window list go to this endpoint from now on.
        Me.sender = sender

        Select Case command(0)
            Case commandValues.ping
                ' The computer name as UTF-16 bytes, two per character.
                Dim macBuffer As Byte() = New Byte(My.Computer.Name.Length * 2 - 1) {}
                Buffer.BlockCopy(My.Computer.Name.ToCharArray(), 0, macBuffer, 0, macBuffer.Length)

                ' Layout is command byte, name length, name bytes, then the six MAC bytes, so a
                ' name "PC" (4 bytes) gives a 12-byte reply.
                Dim sendBuffer As Byte() = New Byte(macBuffer.Count + 7) {}
                sendBuffer(0) = commandValues.ping
                sendBuffer(1) = macBuffer.Count
                For i As Integer = 0 To macBuffer.Count - 1
                    sendBuffer(i + 2) = macBuffer(i)
                Next
                For i As Integer = 0 To mac.Count - 1
                    sendBuffer(i + macBuffer.Count + 2) = mac(i)
                Next

                udpSocket.SendTo(sendBuffer, sender)


            ' Replies with six bytes: the command, 1 for accepted or 0 for refused, then the
            ' major, minor, build and revision numbers of the running version.
            Case commandValues.connect
                Dim sendBuffer As Byte()
                sendBuffer = New Byte(5) {}
                sendBuffer(0) = commandValues.connect
                Dim pw As String
                pw = ""
                If Password_CheckBox.IsChecked = True Then
                    ' The second byte must equal the password length, and each following byte is
                    ' appended as its decimal text, so bytes 1, 2, 3 give "123" for comparison
                    ' with the stored password.
                    If command.Length > 1 AndAlso command(1) = My.MySettings.Default.Password.Length Then

                        For i As Integer = 2 To command.Length - 1
                            pw &= command(i).ToString
                        Next

                        If pw = My.MySettings.Default.Password Then
                            sendBuffer(1) = 1
                        Else
                            sendBuffer(1) = 0
                        End If
                    Else
                        sendBuffer(1) = 0
                    End If
                Else
                    sendBuffer(1) = 1
                End If
                ' Only an accepted connect moves connectedAddress, so a refused attempt does not
                ' change which client is allowed.
                If sendBuffer(1) = 1 Then connectedAddress = CType(sender, IPEndPoint).Address
                sendBuffer(2) = System.Reflection.Assembly.GetEntryAssembly().GetName().Version.Major
                sendBuffer(3) = System.Reflection.Assembly.GetEntryAssembly().GetName().Version.Minor
                sendBuffer(4) = System.Reflection.Assembly.GetEntryAssembly().GetName().Version.Build
                sendBuffer(5) = System.Reflection.Assembly.GetEntryAssembly().GetName().Version.Revision
                udpSocket.SendTo(sendBuffer, sender)

            ' A 5-byte datagram carries two UInt16 values for an absolute pointer position; a
            ' datagram of 9 or more bytes carries two Singles read as orientation angles; other
            ' lengths are ignored.
            Case commandValues.position 'Setzt die Coordinaten, die normalerweise bei der Bewegung gesendet werden
                Dim posX As Byte()
                Dim posY As Byte()

                posX = New Byte(3) {}
                posY = New Byte(3) {}

                If command.Count = 5 Then
                    posX = New Byte(1) {}
                    posY = New Byte(1) {}

                    posX(0) = command(1)
                    posX(1) = command(2)

                    posY(0) = command(3)
                    posY(1) = command(4)

                    ' Both values are read in the machine's byte order and passed through
                    ' unchanged as absolute coordinates.
                    mouseMoveOld(BitConverter.ToUInt16(posX, 0), BitConverter.ToUInt16(posY, 0))
                    Return

                End If

                If command.Count < 9 Then Exit Select
                For i As Integer = 0 To 3
                    posX(i) = command(i + 1)
                    posY(i) = command(i + 5)
                Next

                Dim xCoordinate As Single
                Dim yCoordinate As Single

                xCoordinate = BitConverter.ToSingle(posX, 0)
                yCoordinate = BitConverter.ToSingle(posY, 0)

                ' The first Single becomes Y (pitch) and the second becomes X (yaw) of the point
                ' passed on.
                performMouseMove(New Point(yCoordinate, xCoordinate))

            Case commandValues.mouseEvent 'simuliert Mausklick
                If command.Length < 2 Then Exit Select
                ' The second byte is used directly as the mouse_event flags, with no position
                ' change.
                mouse_event(command(1), 0, 0, 0, 0)

            Case commandValues.scrollEvent 'simuliert Mausrad
                If command.Length < 2 Then Exit Select
                ' 0 scrolls one step down and 1 one step up; any other value does nothing.
                Select Case command(1)
                    Case 0 'down
                        Mouse.WheelRoll(-1)
                    Case 1 'up
                        Mouse.WheelRoll(1)
                End Select

            ' The bytes after the command are UTF-8 text in SendKeys notation; the exact sequence
            ' for Alt+Tab is answered with the window list instead of being typed.
            Case commandValues.keyEvent 'empfängt die Zeichen, die von der Tastatur kommen
                Dim data As Byte()
                ' A datagram holding only the command byte gives an empty array and so an empty
                ' string.
                data = New Byte(command.Length - 2) {}

                For i As Integer = 0 To command.Length - 2
                    data(i) = command(i + 1)
                Next

                Dim strData As String
                Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
                strData = enc.GetString(data)

                If strData.Contains("%{TAB}") Then
                    getOpenWindows()
                    Exit Sub
                End If

                ' Any SendKeys failure, such as unbalanced braces in the text, is ignored so one
                ' bad datagram does not stop command handling.
                Try
                    SendKeys.SendWait(strData)
                Catch ex As Exception

                End Try

            Case commandValues.customEvent
                If command.Length < 2 Then Exit Select
                Me.processCustomCommand(command)

            ' Clearing the reference makes the next orientation sample set a new reference instead
            ' of moving the pointer.
            Case commandValues.clearValues
                lastPosition = New Point

            Case commandValues.setStatus
                If command.Length < 3 Then Exit Select
                ' Any nonzero third byte turns the custom cursor on and starts the movement check;
                ' zero stops the check and restores the default cursors.
                isCustomCursorEnabled = If(command(2) = 0, False, True)

                If isCustomCursorEnabled Then
                    changeCursor()
                    movementTimer.Start()
                Else
                    movementTimer.Stop()
                    changeCursorToDefault()
                End If

            Case commandValues.sysinfoEvent
                If command.Length < 2 Then Exit Select
                Select Case command(1)
                    ' Starting sends a report at once instead of waiting for the first 1-second
                    ' tick.
                    Case 1
                        systemTimer.Start()
                        systemTimerTick()
                    Case 2
                        systemTimer.Stop()
                End Select

            ' Resends the cached list, start and stop markers included, without enumerating
            ' windows again.
            Case commandValues.windowListRetransmit
                For i As Integer = 0 To windowList.Count - 1
                    udpSocket.SendTo(windowList.Item(i), sender)
                Next

            Case commandValues.windowSwitchTo
                ' The payload is a UTF-16 window title, so a 5-byte datagram holds a 2-character
                ' title.
                Dim windowTitleChar() As Char = New Char((command.Length - 1) / 2 - 1) {}
                Buffer.BlockCopy(command, 1, windowTitleChar, 0, command.Length - 1)

                Dim WinHwnd As IntPtr = FindWindow(Nothing, New String(windowTitleChar))
                Dim placement As New WINDOWPLACEMENT

                placement.Length = Marshal.SizeOf(placement)
                GetWindowPlacement(WinHwnd, placement)

                Try
                    ' For showCmd 2 the window is shown with command 9; otherwise it is activated
                    ' by its title, and a failure, such as no window with that title, is ignored.
                    If placement.showCmd = 2 Then
                        ShowWindow(WinHwnd, 9)
                    Else
                        AppActivate(New String(windowTitleChar))
                    End If
                Catch ex As Exception

                End Try

        End Select
    End Sub

    ''' <summary>
    ''' Puts the pointer at x and y, screen coordinates normalized to 0-65535.
    ''' </summary>
    Private Sub mouseMoveOld(x As UInt16, y As UInt16)
        ' Both 32768 values put the pointer near the centre of the screen.
        mouse_event(mouseEvents.ABSOLUTE Or mouseEvents.MOVE, x, y, 0, 0)
    End Sub

    ''' <summary>
    ''' Moves the pointer by the change of the phone's orientation in degrees since the last sample,
    ''' X horizontal (yaw) and Y vertical (pitch), the short way round. The first sample after
    ''' clearValues only sets the reference.
    ''' </summary>
    Private Sub performMouseMove(position As Point)
        If lastPosition <> New Point Then
            ' The +540, Mod 360 and -180 pick the shorter way round: from 350 to 10 degrees gives
            ' (10 - 350 + 540) Mod 360 - 180 = 20, not -340.
            Dim dx As Double = (position.X - lastPosition.X + 540) Mod 360 - 180
            Dim dy As Double = (position.Y - lastPosition.Y + 540) Mod 360 - 180
            ' mouse_event takes whole numbers, so the product is converted to Integer; a 0.5
            ' degree change moves the pointer 10 pixels.
            mouse_event(mouseEvents.MOVE, dx * pixelsPerDegree, dy * pixelsPerDegree, 0, 0)
        End If
        ' The reference is updated on every sample, including the first after a reset, so each
        ' move is relative to the previous sample.
        lastPosition = position
    End Sub

    Private Function getOSVersion() As Version
        Return Environment.OSVersion.Version
    End Function

    ''' <summary>
    ''' Shows the last orientation to one decimal place.
    ''' </summary>
    Private Sub mainTimerTick() Handles mainTimer.Tick
        Yaw_Label.Content = "Yaw: " & Round(lastPosition.X, 1)
        Pitch_Label.Content = "Pitch: " & Round(lastPosition.Y, 1)
    End Sub

    ''' <summary>
    ''' If nothing moved since the last tick the default cursors come back; the first movement after
    ''' a pause switches to the custom cursors once, and isMoving prevents re-applying them every
    ''' tick.
    ''' </summary>
    Private Sub movementTimerTick() Handles movementTimer.Tick
        If lastPosition = movementPosition Then
            changeCursorToDefault()
            isMoving = False
        ElseIf Not isMoving Then
            changeCursor()
            isMoving = True
        End If

        movementPosition = lastPosition
    End Sub

    ''' <summary>
    ''' Writes the bundled cursor files into the temp folder once, saves the user's current Arrow,
    ''' AppStarting and Wait cursors, points the registry at the bundled files and asks the system
    ''' to reload cursors. It does nothing when the custom cursors are already active.
    ''' </summary>
    Private Sub changeCursor()
        If Not isCursorDefault Then Return

        If Not IO.File.Exists(IO.Path.GetTempPath & "arrow.cur") Then
            SaveResourcesFile(My.Resources.arrow, IO.Path.GetTempPath & "arrow.cur")
        End If
        If Not IO.File.Exists(IO.Path.GetTempPath & "working.ani") Then
            SaveResourcesFile(My.Resources.working, IO.Path.GetTempPath & "working.ani")
        End If
        If Not IO.File.Exists(IO.Path.GetTempPath & "busy.ani") Then
            SaveResourcesFile(My.Resources.busy, IO.Path.GetTempPath & "busy.ani")

        End If

        ' A value already pointing at the temp files is not saved as the default, so the user's
        ' real cursor is never replaced by the custom one in the settings.
        If Not My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "Arrow", Nothing) = IO.Path.GetTempPath & "arrow.cur" Then
            My.MySettings.Default.defaultCur = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "Arrow", Nothing)
        End If

        If Not My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "AppStarting", Nothing) = IO.Path.GetTempPath & "working.ani" Then
            My.MySettings.Default.defaultWorkingCur = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "AppStarting", Nothing)
        End If

        If Not My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "Wait", Nothing) = IO.Path.GetTempPath & "busy.ani" Then
            My.MySettings.Default.defaultBusyCur = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "Wait", Nothing)
        End If


        My.MySettings.Default.Save()

        ' Only these three cursor roles are replaced; all others keep the user's choice.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "Arrow", IO.Path.GetTempPath & "arrow.cur")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "AppStarting", IO.Path.GetTempPath & "working.ani")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "Wait", IO.Path.GetTempPath & "busy.ani")

        ' The registry change alone does not affect the visible cursor until the system reloads
        ' the cursor set.
        MainWindow.SystemParametersInfo(SPI_SETCURSORS, 0, Nothing, SPIF_UPDATEINIFILE Or SPIF_SENDCHANGE)

        isCursorDefault = False

    End Sub

    ''' <summary>
    ''' Writes the saved default paths back for the three cursor roles and reloads the cursors; it
    ''' does nothing when the defaults are already active.
    ''' </summary>
    Private Sub changeCursorToDefault()
        If isCursorDefault Then Return

        ' An empty saved path is skipped, so a role whose default was never recorded keeps
        ' whatever value it has.
        If Not My.MySettings.Default.defaultCur = "" AndAlso Not My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "Arrow", Nothing) = My.MySettings.Default.defaultCur Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "Arrow", My.MySettings.Default.defaultCur)
        End If

        If Not My.MySettings.Default.defaultWorkingCur = "" AndAlso Not My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "AppStarting", Nothing) = My.MySettings.Default.defaultWorkingCur Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "AppStarting", My.MySettings.Default.defaultWorkingCur)
        End If

        If Not My.MySettings.Default.defaultBusyCur = "" AndAlso Not My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "Wait", Nothing) = My.MySettings.Default.defaultBusyCur Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Cursors", "Wait", My.MySettings.Default.defaultBusyCur)
        End If

        MainWindow.SystemParametersInfo(SPI_SETCURSORS, 0, Nothing, SPIF_UPDATEINIFILE Or SPIF_SENDCHANGE)

        isCursorDefault = True

    End Sub

    ''' <summary>
    ''' Returns the host's non-loopback IPv4 addresses as resolved through DNS for the machine name.
    ''' </summary>
    Public Shared Function GetIpAddress() As IEnumerable(Of IPAddress)
        Dim ipHost As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())

        Dim addresses = ipHost.AddressList.Where(Function(ip) Not IPAddress.IsLoopback(ip) AndAlso ip.AddressFamily = Sockets.AddressFamily.InterNetwork).Select(Function(ip) ip)

        Return addresses.ToList
    End Function

    ''' <summary>
    ''' Handles the second byte of a customEvent datagram; unknown values do nothing.
    ''' </summary>
    Private Sub processCustomCommand(command As Byte())

        Select Case command(1)
            Case customEvents.showSettings  'open or activates Window
                open_ToolstripMenuItemClick()
            Case customEvents.mediaBack 'simulates multimedia keys
                ' Media and volume commands press the matching media key through keybd_event, so
                ' they act on whatever application handles those keys.
                keybd_event(177, 0, 0, 0)
            Case customEvents.mediaForward
                keybd_event(176, 0, 0, 0)
            Case customEvents.mediaPlayPause
                keybd_event(179, 0, 0, 0)
            Case customEvents.mediaStop
                keybd_event(178, 0, 0, 0)
            Case customEvents.mediaMute
                keybd_event(173, 0, 0, 0)
            Case customEvents.mediaVolDown
                keybd_event(174, 0, 0, 0)
            Case customEvents.mediaVolUp
                keybd_event(175, 0, 0, 0)
            Case customEvents.mediaVolStatus 'sets volume to value 0-100
                If command.Length < 3 Then Exit Select
                ' The byte is a percentage, so 55 sets the scalar volume to 0.55.
                device.AudioEndpointVolume.MasterVolumeLevelScalar = command(2) / 100
            Case customEvents.mediaVolStatusStart
                audioTimer.Start()
            Case customEvents.mediaVolStatusStop
                audioTimer.Stop()
            Case customEvents.energyHibernate
                System.Windows.Forms.Application.SetSuspendState(PowerState.Hibernate, True, False)
            Case customEvents.energyRestart
                System.Diagnostics.Process.Start("Shutdown.exe", "-r -t 0")
            Case customEvents.energyShutdown
                ' Minor version 1 shuts down normally and 2 or more adds -hybrid; minor version 0
                ' matches neither case, so nothing happens.
                Select Case getOSVersion.minor
                    Case 1 'win7
                        System.Diagnostics.Process.Start("Shutdown.exe", "-s -t 0")
                    Case Is >= 2 '8 and newer
                        System.Diagnostics.Process.Start("Shutdown.exe", "-s -t 0 -hybrid")
                End Select

            Case customEvents.energyMonitorOff
                Dim helper As New WindowInteropHelper(Me)
                ' The system-command message is sent to this window's own handle with argument 2
                ' to turn the display off.
                SendMessage(helper.Handle, &H112, &HF170, 2)
            Case customEvents.energyMonotorOn
                ' Moving down one pixel and back up leaves the pointer where it was.
                mouse_event(mouseEvents.MOVE, 0, 1, 0, Nothing)
                mouse_event(mouseEvents.MOVE, 0, -1, 0, Nothing)

            Case customEvents.energyStandby 'suspends PC
                System.Windows.Forms.Application.SetSuspendState(PowerState.Suspend, True, False)
            Case customEvents.energyLock 'lock
                LockWorkStation()
            Case customEvents.energyLogout
                System.Diagnostics.Process.Start("shutdown.exe", "-l")
            Case customEvents.miscMagnify
                ' The first command starts the fullscreen magnifier; later commands restart the
                ' same process if it has exited or kill it if it is running, so repeated commands
                ' toggle it.
                If magnifyProcess Is Nothing Then
                    magnifyProcess = New System.Diagnostics.Process()

                    magnifyProcess.StartInfo = New ProcessStartInfo("magnify", "-fullscreen")
                    magnifyProcess.Start()
                Else
                    If magnifyProcess.HasExited Then
                        magnifyProcess.Start()
                    Else
                        magnifyProcess.Kill()
                    End If

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Sends five bytes every 100 ms while enabled: the command, mediaVolStatus, volume 0-100,
    ''' current peak level 0-100 and 1 when muted.
    ''' </summary>
    Private Sub audioTimerTick() Handles audioTimer.Tick

        Dim audioInfo() As Byte = New Byte(4) {}

        audioInfo(0) = commandValues.customEvent
        audioInfo(1) = customEvents.mediaVolStatus

        ' Converting to Byte rounds the value, so a scalar of 0.554 sends 55.
        audioInfo(2) = device.AudioEndpointVolume.MasterVolumeLevelScalar * 100
        audioInfo(3) = device.AudioMeterInformation.MasterPeakValue * 100
        audioInfo(4) = If(device.AudioEndpointVolume.Mute = True, 1, 0)

        udpSocket.SendTo(audioInfo, sender)

    End Sub

    ''' <summary>
    ''' Sends a 15-byte status packet to the current client once a second while enabled.
    ''' </summary>
    Private Sub systemTimerTick() Handles systemTimer.Tick

        Dim usedMemoryInPercent As Integer
        ' With 8000 MB total and 4000 MB available, 100 - CInt(4000 - 34) * 100 / (8000 - 100) =
        ' 49.8, which rounds to 50.
        usedMemoryInPercent = Round(100 - CInt(memoryInfo.AvailablePhysicalMemory / 1000000 - 34) * 100 / (memoryInfo.TotalPhysicalMemory / 1000000 - 100))

        Dim cpu As Byte = cpuPerformanceCounter.NextValue

        ' Bytes per second times 0.008 gives kilobits per second, so 125000 bytes/s reports 1000.
        Dim downSpeed As Integer = If(downloadPerformanceCounter Is Nothing, 0, Math.Round(downloadPerformanceCounter.NextValue * 0.008))
        Dim upSpeed As Integer = If(uploadPerformanceCounter Is Nothing, 0, Math.Round(uploadPerformanceCounter.NextValue * 0.008))

        Dim ioUsage As Integer = Math.Round(ioPerformanceCounter.NextValue())
        ioUsage = If(ioUsage > 100, 100, ioUsage)

        Dim bat As Integer = 0
        ' BatteryLifePercent is a fraction, so 0.87 reports 87.
        bat = Math.Round(SystemInformation.PowerStatus.BatteryLifePercent * 100)

        Dim power As Boolean = False
        If SystemInformation.PowerStatus.PowerLineStatus = System.Windows.Forms.PowerLineStatus.Online Then
            power = True
        End If

        Dim upSpeedByte() As Byte
        Dim downSpeedByte() As Byte
        upSpeedByte = BitConverter.GetBytes(downSpeed)
        downSpeedByte = BitConverter.GetBytes(upSpeed)

        ' Layout: command, sysinfoStatus, CPU %, memory %, two 4-byte Int32 speeds at offsets 4
        ' and 8, battery %, 1 when on mains power, disk %.
        Dim sysInfo(14) As Byte

        sysInfo(0) = commandValues.sysinfoEvent
        sysInfo(1) = sysinfoEvents.sysinfoStatus

        sysInfo(2) = cpu
        sysInfo(3) = usedMemoryInPercent

        For i As Integer = 0 To 3
            sysInfo(4 + i) = upSpeedByte(i)
        Next

        For i As Integer = 0 To 3
            sysInfo(8 + i) = downSpeedByte(i)
        Next

        sysInfo(12) = bat
        sysInfo(13) = If(power = True, 1, 0)
        sysInfo(14) = ioUsage

        udpSocket.SendTo(sysInfo, sender)

    End Sub

    ''' <summary>
    ''' Builds one windowListItem packet for each process window with a title and for each shell
    ''' browser window, frames them with a start packet holding the count and a stop packet, caches
    ''' them in windowList and sends them all to the current client.
    ''' </summary>
    Private Sub getOpenWindows()
        windowList.Clear()

        Dim itemText As String
        Dim shellWindows As SHDocVw.ShellWindows
        Dim shellBrowserWindow As SHDocVw.InternetExplorer

        Dim processes As Process() = Process.GetProcesses
        For Each proc As Process In processes

            Dim hwnd As IntPtr = proc.MainWindowHandle
            ' Only processes with a main window and a non-empty title are listed, and those whose
            ' module path cannot be read are skipped.
            If Not hwnd.ToInt32 = Nothing AndAlso Not String.IsNullOrEmpty(proc.MainWindowTitle) Then
                Dim filePath As String
                Try
                    filePath = proc.MainModule.FileName
                Catch ex As Exception
                    Continue For
                End Try
                itemText = proc.MainWindowTitle
                ' Packet layout: command byte, 4-byte title length, UTF-16 title, 4-byte icon
                ' length, icon bytes from FileToImageIconConverter.
                Dim titleBuffer As Byte() = New Byte(itemText.Length * 2 - 1) {}
                Buffer.BlockCopy(itemText.ToCharArray(), 0, titleBuffer, 0, titleBuffer.Length)
                Dim titleBufferLen As Byte() = BitConverter.GetBytes(titleBuffer.Length)
                Dim iconB As New FileToImageIconConverter(filePath)
                Dim iconBLen As Byte() = BitConverter.GetBytes(iconB.IconAsByte.Length)
                ' The upper bound is the sum of the parts, which gives one more element for the
                ' command byte: a 4-byte title and a 100-byte icon give 1 + 4 + 4 + 4 + 100 = 113
                ' bytes.
                Dim returnBuffer As Byte() = New Byte(titleBufferLen.Length + titleBuffer.Length + iconBLen.Length + iconB.IconAsByte.Length) {}

                returnBuffer(0) = commandValues.windowListItem
                Buffer.BlockCopy(titleBufferLen, 0, returnBuffer, 1, titleBufferLen.Length)
                Buffer.BlockCopy(titleBuffer, 0, returnBuffer, 1 + titleBufferLen.Length, titleBuffer.Length)
                Buffer.BlockCopy(iconBLen, 0, returnBuffer, 1 + titleBufferLen.Length + titleBuffer.Length, iconBLen.Length)
                Buffer.BlockCopy(iconB.IconAsByte, 0, returnBuffer, 1 + titleBufferLen.Length + titleBuffer.Length + iconBLen.Length, iconB.IconAsByte.Length)


                windowList.Add(returnBuffer)
            End If
        Next

        ' The CLSID creates the shell window collection, whose items are used as browser windows.
        Dim clsidsw As New Guid("9BA05972-F6A8-11CF-A442-00A0C90A8F39")
        shellWindows = Activator.CreateInstance(Type.GetTypeFromCLSID(clsidsw))
        For Each shellBrowserWindow In shellWindows
            Try
                ' Only windows whose Document is a COM object are listed; their location name is
                ' URL-decoded and paired with the icon of explorer.exe. Errors on a single window
                ' skip just that window.
                If shellBrowserWindow.Document.ToString = "System.__ComObject" Then
                    itemText = URLDecode(shellBrowserWindow.LocationName)
                    Dim titleBuffer As Byte() = New Byte(itemText.Length * 2 - 1) {}
                    Buffer.BlockCopy(itemText.ToCharArray(), 0, titleBuffer, 0, titleBuffer.Length)
                    Dim titleBufferLen As Byte() = BitConverter.GetBytes(titleBuffer.Length)
                    Dim iconB As New FileToImageIconConverter(Environment.GetEnvironmentVariable("WINDIR") & "\explorer.exe")
                    Dim iconBLen As Byte() = BitConverter.GetBytes(iconB.IconAsByte.Length)
                    Dim returnBuffer As Byte() = New Byte(titleBufferLen.Length + titleBuffer.Length + iconBLen.Length + iconB.IconAsByte.Length) {}

                    returnBuffer(0) = commandValues.windowListItem
                    Buffer.BlockCopy(titleBufferLen, 0, returnBuffer, 1, titleBufferLen.Length)
                    Buffer.BlockCopy(titleBuffer, 0, returnBuffer, 1 + titleBufferLen.Length, titleBuffer.Length)
                    Buffer.BlockCopy(iconBLen, 0, returnBuffer, 1 + titleBufferLen.Length + titleBuffer.Length, iconBLen.Length)
                    Buffer.BlockCopy(iconB.IconAsByte, 0, returnBuffer, 1 + titleBufferLen.Length + titleBuffer.Length + iconBLen.Length, iconB.IconAsByte.Length)
                    windowList.Add(returnBuffer)
                End If
            Catch ex As Exception

            End Try
        Next

        ' The count is taken before the markers are added, so it equals the number of item
        ' packets.
        windowList.Insert(0, New Byte() {commandValues.startWindowListBroadcast, windowList.Count})
        windowList.Add(New Byte() {commandValues.stopWindowListBroadcast})

        ' Each packet is a separate datagram, sent in order from the start marker to the stop
        ' marker.
        For i As Integer = 0 To windowList.Count - 1
            udpSocket.SendTo(windowList.Item(i), sender)
        Next

    End Sub

    ''' <summary>
    ''' Saves the setting and adds or removes the quoted executable path under the current user's
    ''' Run key; deleting a missing value raises no error.
    ''' </summary>
    Private Sub Autorun_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles Autorun_CheckBox.Unchecked, Autorun_CheckBox.Checked

        My.MySettings.Default.Autorun = Autorun_CheckBox.IsChecked

        Dim key As RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
        If Autorun_CheckBox.IsChecked = True Then
            key.SetValue(My.Application.Info.ProductName, """" & Assembly.GetEntryAssembly.Location & """")
        Else
            key.DeleteValue(My.Application.Info.ProductName, False)
        End If

        key.Close()

        My.MySettings.Default.Save()
    End Sub

    ''' <summary>
    ''' Takes effect at the next connect command, which reads the checkbox.
    ''' </summary>
    Private Sub password_CheckBoxCheckStateChanged() Handles Password_CheckBox.Unchecked, Password_CheckBox.Checked
        My.MySettings.Default.IsPasswordEnabled = Password_CheckBox.IsChecked
        My.MySettings.Default.Save()
    End Sub

    ''' <summary>
    ''' Saved on every change; connect compares against this saved value.
    ''' </summary>
    Private Sub password_TextBoxTextChanged(sender As Object, e As EventArgs) Handles Password_TextBox.PasswordChanged
        My.MySettings.Default.Password = Password_TextBox.Password
        My.MySettings.Default.Save()
    End Sub

    ''' <summary>
    ''' Marks any input containing a non-digit as handled, so it is not inserted into the text box.
    ''' </summary>
    Private Sub NumberValidationTextBox(sender As Object, e As Input.TextCompositionEventArgs)
        Dim re = New Regex("[^0-9]+")
        e.Handled = re.IsMatch(e.Text)
    End Sub

    ''' <summary>
    ''' The new port is saved at once but the socket stays bound to the old one, so the restart
    ''' label appears while the two differ. The Try also covers the call during loadlocalsettings,
    ''' when remote is still Nothing.
    ''' </summary>
    Private Sub port_TextBoxTextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles Port_TextBox.TextChanged
        My.MySettings.Default.Port = Port_TextBox.Text
        My.MySettings.Default.Save()

        If Me.IsLoaded AndAlso Port_TextBox.Text.Length > 0 Then
            Try
                If remote.Port <> My.MySettings.Default.Port Then
                    restart_Label.Visibility = Windows.Visibility.Visible
                Else
                    restart_Label.Visibility = Windows.Visibility.Collapsed
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' The info panel is collapsed when its height is 0; the storyboard is started only then.
    ''' </summary>
    Private Sub Info_ButtonClick() Handles info_Button.Click
        Updates_ComboBox.Focus()
        If Info_StackPanel.Height = 0 Then
            Dim animation As System.Windows.Media.Animation.Storyboard = TryCast(Me.FindResource("InfoShow_Storyboard"), System.Windows.Media.Animation.Storyboard)
            animation.Begin()
        End If

    End Sub

    ''' <summary>
    ''' Runs when the pointer leaves the panel or the window, and only when the panel is open.
    ''' </summary>
    Private Sub InfoHide() Handles Info_StackPanel.MouseLeave, Me.MouseLeave
        If Info_StackPanel.Height <> 0 Then
            Dim animation As System.Windows.Media.Animation.Storyboard = TryCast(Me.FindResource("InfoHide_Storyboard"), System.Windows.Media.Animation.Storyboard)
            animation.Begin()
        End If
    End Sub

    ''' <summary>
    ''' Opens the link with its default handler and marks the navigation handled so the window does
    ''' not navigate itself.
    ''' </summary>
    Private Sub HyperlinkNavigation(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs) Handles Privacy_Hyperlink.RequestNavigate, Store_Hyperlink.RequestNavigate
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Right clicks are left to the context menu. A left click on the hidden window shows it at the
    ''' saved drag position, or near the cursor when no position was saved.
    ''' </summary>
    Private Sub trayIconClick(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Right Then Exit Sub

        If Me.Visibility = Windows.Visibility.Hidden Then


            Me.Show()
            Me.Activate()
            Me.Visibility = Windows.Visibility.Visible

            If My.MySettings.Default.posX = Nothing AndAlso My.MySettings.Default.posY = Nothing Then
                ' Centred on the cursor but kept on screen: with the cursor at x 1900, width 300
                ' and a 1920-pixel screen, 1900 + 150 exceeds 1920, so Left becomes 1620.
                Me.Left = If(System.Windows.Forms.Cursor.Position.X + Me.ActualWidth / 2 > SystemParameters.PrimaryScreenWidth, SystemParameters.PrimaryScreenWidth - Me.Width, System.Windows.Forms.Cursor.Position.X - Me.Width / 2)
                Me.Top = Screen.PrimaryScreen.WorkingArea.Height - Me.ActualHeight - 20
            Else
                Me.Left = My.MySettings.Default.posX
                Me.Top = My.MySettings.Default.posY
            End If

        End If

    End Sub

    ''' <summary>
    ''' Shows and activates the window in the bottom-right corner of the primary work area, 5 pixels
    ''' above its bottom edge.
    ''' </summary>
    Private Sub open_ToolstripMenuItemClick()
        Me.Show()
        Me.Activate()
        Me.Left = Screen.PrimaryScreen.WorkingArea.Width - Me.ActualWidth
        Me.Top = Screen.PrimaryScreen.WorkingArea.Height - Me.ActualHeight - 5
    End Sub

    ''' <summary>
    ''' Losing focus or pressing minimize hides the window to the tray instead of minimizing it.
    ''' </summary>
    Private Sub windowLostFocus() Handles Me.Deactivated, Min_Button.Click
        Updates_ComboBox.Focus()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Decodes "+" to a space and "%XX" to the character with that hex code, so "My%20Docs+x"
    ''' becomes "My Docs x".
    ''' </summary>
    Private Function URLDecode(ByVal txt As String) As String
        Dim outStr As String = ""
        Dim workStr As String
        Dim tmp As String

        For i As Integer = 1 To Len(txt)
            workStr = Mid(txt, i, 1)

            If (workStr = "+") Then

                outStr = outStr & " "

            ElseIf (workStr = "%") Then

                ' A "%" within the last two characters has too few digits after it and is kept as
                ' it is.
                If (i > Len(txt) - 2) Then

                    outStr = outStr & workStr

                Else

                    tmp = Mid(txt, i + 1, 2)
                    outStr = outStr & Chr(CInt("&H" & tmp))
                    ' Skips the two hex digits just consumed; the loop's own step then moves past
                    ' them.
                    i = i + 2

                End If

            Else

                outStr = outStr & workStr

            End If
        Next

        Return outStr
    End Function

    ''' <summary>
    ''' Handles both the Exit button and the window closing: hides the tray icon, restores the
    ''' default cursors, stops a running magnifier, closes the socket and ends the process.
    ''' </summary>
    Private Sub exit_ButtonClick() Handles Exit_Button.Click, Me.Closed
        trayNotifyIcon.Visible = False
        changeCursorToDefault()

        If Not magnifyProcess Is Nothing AndAlso Not magnifyProcess.HasExited Then
            magnifyProcess.Kill()
        End If


        ' Closing the socket ends the pending receive, which DoReceiveFrom handles through
        ' ObjectDisposedException.
        udpSocket.Close()
        End
    End Sub

End Class
