' Starts the loader application and holds its shared state: configuration, status bar, network
' helpers and device utilities. Main moves a leftover .txt configuration to .xml, loads it, builds
' the status bar, points the language module at the configured language file and starts the server
' watcher. It then creates and localizes the loader form and runs it as the active window. The
' status bar follows whichever form is assigned to ActiveWindow, while a one-second timer and the
' watcher's event keep its signal and connection icons current. Settings are read through the Cfg
' indexer with a key, a section and a default, so Cfg must be loaded before any of these
' properties is used.
Imports System.Runtime.InteropServices
Imports System.Text
Imports DalleTro.Windows.Forms
Imports DalleTro.Configuration
Imports OpenNETCF.Net
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.IO
Imports System.Data
Imports System.Reflection

Friend Class MAIN
#Region "Variables"
    ''' <summary>
    ''' Ends with a backslash so file names can be appended directly, as Main and CertFile do.
    ''' </summary>
    Private Shared sAppPath As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\"
    Private Shared sLoginPass As String = ""

    Private Shared frmActiveWindow As Form
    ''' <summary>
    ''' Cached wireless adapter for DeviceIP and DeviceMAC, filled lazily by RecreateNetAdapter; it
    ''' stays Nothing while no wireless adapter exists.
    ''' </summary>
    Private Shared NetAdapter As OpenNETCF.Net.Adapter

    Private Shared CurLangFileName As String

    Friend Shared Cfg As Configer
    Friend Shared CsvAdapter As New DalleTro.Data.CsvAdapter

    Friend Shared WithEvents ServerWatcher As ServerConnectWatcher
    Friend Shared Scripter As DatakeyScripter
    Friend Shared SecureScripter As SDatakeyScripter

    Friend Shared Status As New DalleTro.Windows.Forms.StatusField

    Friend Shared frmSaveForm As Form

    Friend Shared pText As DalleTro.Windows.Forms.StatusPanel
    Friend Shared pConnected As DalleTro.Windows.Forms.StatusPanel
    Friend Shared pSignal As DalleTro.Windows.Forms.StatusPanel
    Private Shared WithEvents tmrSignalRefresh As Timer
    ''' <summary>
    ''' Two entries: index 0 is shown while disconnected and index 1 while connected, both loaded
    ''' from resources in InitializeStatus.
    ''' </summary>
    Private Shared pConnectedIcons(1) As Icon
    ''' <summary>
    ''' Six entries, from index 0 for no or weakest signal up to 5 for strongest, matching the six
    ''' files loaded in InitializeStatus.
    ''' </summary>
    Friend Shared pSignalIcons(5) As Icon
#End Region
    Declare Function KernelIoControl Lib "coredll" Alias "KernelIoControl" (ByVal dwIoControlCode As Int32, ByVal lpInBuf As IntPtr, ByVal nInBufSize As Int32, ByVal lpOutBuf As IntPtr, ByVal nOutBufSize As Int32, ByVal lpBytesReturned As Int32) As Int32
    Declare Sub SetCleanRebootFlag Lib "coredll" Alias "SetCleanRebootFlag" ()
    Const FILE_ANY_ACCESS As Integer = 0
    Const FILE_DEVICE_HAL As Integer = 257
    Const METHOD_BUFFERED As Integer = 0
    ''' <summary>
    ''' Builds the HAL reboot control code the way CTL_CODE does; with the access and method bits
    ''' zero this is (257 &lt;&lt; 16) Or (15 &lt;&lt; 2) = 16842752 + 60 = 16842812.
    ''' </summary>
    Const IOCTL_HAL_REBOOT _
          As Integer = ((FILE_DEVICE_HAL << 16) Or _
          (FILE_ANY_ACCESS << 14) Or _
          (15 << 2) Or _
          (METHOD_BUFFERED))

    Private Shared frmLoader As frmLoader

    Declare Function SystemParametersInfo Lib "coredll" Alias "SystemParametersInfo" (ByVal uiAction As UInt32, ByVal uiParam As UInt32, ByVal pvParam As System.Text.StringBuilder, ByVal fWinIni As UInt32) As Int32
    Friend Const SPI_GETOEMINFO As Integer = 258

    Private Const CERTIFICATE_FILE_NAME As String = "Mobile.P12"

#Region "Methods"
    ' ----------------------------------------------------------------------
    ' Main - Das ist der Einstiegspunkt in die Anwendung
    '
    ' ----------------------------------------------------------------------
    Friend Shared Sub Main()
        ' If an older DKLoader.Configuration.txt is present it overwrites the .xml copy and is
        ' then deleted; any file error is ignored so startup continues with whatever .xml exists.
        Try
            Dim fiConfig As New FileInfo(sAppPath & "DKLoader.Configuration.txt")
            If fiConfig.Exists Then
                fiConfig.CopyTo(sAppPath & "DKLoader.Configuration.xml", True)
                fiConfig.Delete()
            End If
            fiConfig = Nothing
        Catch ex As Exception

        End Try
        ' Must load before anything reads settings, since the language file name, server IP and
        ' CSV delimiter below all come from Cfg.
        Cfg = New Configer(sAppPath & "DKLoader.Configuration.xml", "General")
        Cfg.Load()

        InitializeStatus()

        ' With Language set to EN, for example, the file becomes DKLoader.Language.EN.xml in the
        ' application folder.
        CurLangFileName = "DKLoader.Language." & Cfg("Language") & ".xml"

        ML.FileName = sAppPath & CurLangFileName

        ' The watcher is built with the IP setting, and its ServerConnectedChanged event drives
        ' the connection icon.
        ServerWatcher = New ServerConnectWatcher(IP)
        ServerWatcher.Enabled = True

        DialogBox.FullScreen = True
        ' ML.FileName is set first because every GetTxt call here reads from that file; the last
        ' argument of each call is the text used when the entry is absent.
        DialogBox.ChangeButtonsText(ML.GetTxt("Buttons", "OK", "OK"), _
                    ML.GetTxt("Buttons", "Cancel", "Zurück"), _
                    ML.GetTxt("Buttons", "Abort", "Abbruch"), _
                    ML.GetTxt("Buttons", "Retry", "Wieder"), _
                    ML.GetTxt("Buttons", "Ignore", "Ignor."), _
                    ML.GetTxt("Buttons", "Yes", "Ja"), _
                    ML.GetTxt("Buttons", "No", "Nein"))

        DeviceUI.HideStartButton()
        DeviceUI.HideSIPButton()

        ' Creates frmLoader, styles its buttons and applies the language texts before the form is
        ' first shown.
        LoadForms()

        CsvAdapter.Delimiter = CSVDelimiter

        ' Assigning through the property shows the form and moves the status bar onto it before
        ' the message loop starts.
        ActiveWindow = frmLoader

        Application.Run(ActiveWindow)

    End Sub


    ''' <summary>
    ''' The setter shows the new form before hiding the previous one, so a form stays visible during
    ''' the switch, and reparents the shared status bar onto the new form.
    ''' </summary>
    Friend Shared Property ActiveWindow() As Form
        Get
            Return frmActiveWindow
        End Get
        Set(ByVal Value As Form)
            Value.Show()
            DeviceUI.HideStartButton()

            Status.Parent = Value
            Status.BringToFront()

            If Not frmActiveWindow Is Nothing Then
                frmActiveWindow.Hide()
            End If
            frmActiveWindow = Value
        End Set
    End Property
    Friend Shared ReadOnly Property AppPath() As String
        Get
            Return sAppPath
        End Get
    End Property
    Friend Shared ReadOnly Property CertFile() As String
        Get
            Return AppPath & CERTIFICATE_FILE_NAME
        End Get
    End Property


    Friend Shared ReadOnly Property IP() As String
        Get
            Return Cfg("IP", "General", "192.168.1.51")
        End Get
    End Property
    ''' <summary>
    ''' Reads and writes the CommunicationProd section; the setter calls Cfg.Save, so every
    ''' assignment is written to the file at once.
    ''' </summary>
    Friend Shared Property Version_Prod() As String
        Get
            Return Cfg("Version", "CommunicationProd", "V_1.0")
        End Get
        Set(ByVal Value As String)
            Cfg("Version", "CommunicationProd") = Value
            Cfg.Save()
        End Set
    End Property
    ''' <summary>
    ''' Same as Version_Prod but for the CommunicationTest section, also saving on every assignment.
    ''' </summary>
    Friend Shared Property Version_Test() As String
        Get
            Return Cfg("Version", "CommunicationTest", "V_1.0")
        End Get
        Set(ByVal Value As String)
            Cfg("Version", "CommunicationTest") = Value
            Cfg.Save()
        End Set
    End Property
    Friend Shared ReadOnly Property CSVDelimiter() As Char
        Get
            Return Cfg("CSVDelimiter", "General", ",")
        End Get
    End Property
    Friend Shared ReadOnly Property AutoLogin() As String
        Get
            Return Cfg("AutoLogin", "General", "0")
        End Get
    End Property
    Friend Shared ReadOnly Property URL_Prod() As String
        Get
            Return Cfg("Remoting", "CommunicationProd", "http://192.168.1.51/remws/remoting.asmx")
        End Get
    End Property
    Friend Shared ReadOnly Property SURL_Prod() As String
        Get
            Return Cfg("SRemoting", "CommunicationProd", "http://192.168.1.51/remws/remoting.asmx")
        End Get
    End Property
    Friend Shared ReadOnly Property IsRemotingSecured_Prod() As Boolean
        Get
            Return Cfg("SecureRemoting", "CommunicationProd", "1")
        End Get
    End Property
    Friend Shared ReadOnly Property URL_Test() As String
        Get
            Return Cfg("Remoting", "CommunicationTest", "http://192.168.1.51/remws/remoting.asmx")
        End Get
    End Property
    Friend Shared ReadOnly Property SURL_Test() As String
        Get
            Return Cfg("SRemoting", "CommunicationTest", "http://192.168.1.51/remws/remoting.asmx")
        End Get
    End Property
    Friend Shared ReadOnly Property IsRemotingSecured_Test() As Boolean
        Get
            Return Cfg("SecureRemoting", "CommunicationTest", "1")
        End Get
    End Property
    ''' <summary>
    ''' Fills a 200-character builder with the OEM information string through SystemParametersInfo,
    ''' passing 199 as the size, and returns the builder's contents as they stand.
    ''' </summary>
    Friend Shared ReadOnly Property Manufacturer() As String
        Get
            Dim strBuilder As New StringBuilder(200)
            SystemParametersInfo(SPI_GETOEMINFO, 199, strBuilder, 0)
            Return strBuilder.ToString
        End Get
    End Property
    Friend Shared ReadOnly Property SerialNumber() As String
        Get
            Return DeviceID.MyDevice.ID
        End Get
    End Property
    ''' <summary>
    ''' Looks up the wireless adapter on first use; when none exists NetAdapter stays Nothing, the
    ''' property access throws and the caller gets 0.0.0.0.
    ''' </summary>
    Friend Shared ReadOnly Property DeviceIP() As String
        Get
            Try
                If NetAdapter Is Nothing Then
                    RecreateNetAdapter()
                End If
                Return NetAdapter.CurrentIpAddress
            Catch ex As Exception
                Return "0.0.0.0"
            End Try
        End Get
    End Property
    ''' <summary>
    ''' BitConverter.ToString yields hyphen-separated uppercase hex such as 00-1A-2B-3C-4D-5E, the
    ''' same shape as the fallback returned on any error.
    ''' </summary>
    Friend Shared ReadOnly Property DeviceMAC() As String
        Get
            Try
                If NetAdapter Is Nothing Then
                    RecreateNetAdapter()
                End If
                Return BitConverter.ToString(NetAdapter.MacAddress, 0, NetAdapter.MacAddress.Length)
            Catch ex As Exception
                Return "00-00-00-00-00-00"
            End Try
        End Get
    End Property
    Friend Shared ReadOnly Property StorageCardPath() As String
        Get
            Return Cfg("StorageCardPath", "General", "\Storage Card\")
        End Get
    End Property
    ''' <summary>
    ''' Hashes the whole file with MD5 and returns 32 lowercase hex characters through
    ''' ByteArrayToString; if the file cannot be opened, the FileStream constructor throws to the
    ''' caller.
    ''' </summary>
    Friend Shared Function MD5CalcFile(ByVal strPath As String) As String

        Dim CSPMD5 As MD5CryptoServiceProvider
        Dim arrBytes() As Byte
        Dim objStreamIn As Stream

        CSPMD5 = New MD5CryptoServiceProvider

        objStreamIn = New FileStream(strPath, FileMode.Open, FileAccess.Read)

        arrBytes = CSPMD5.ComputeHash(objStreamIn)

        objStreamIn.Close()
        objStreamIn = Nothing
        CSPMD5 = Nothing

        Return ByteArrayToString(arrBytes)

    End Function
    ''' <summary>
    ''' Formats each byte as two uppercase hex digits and lowercases the result, so the bytes 10 and
    ''' 255 give "0aff"; an empty array gives an empty string.
    ''' </summary>
    Friend Shared Function ByteArrayToString(ByVal arrInput As Byte()) As String
        Dim i As Integer
        Dim sb As New StringBuilder(arrInput.Length)
        ' Bytewerte formatiert hinzufügen.
        For i = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next
        Return sb.ToString().ToLower
    End Function
    ''' <summary>
    ''' Reverses ByteArrayToString by reading the text two characters at a time as hex: "0aff" has
    ''' length 4, so the array bound is 1 and the two elements become 10 and 255. Either letter case
    ''' is accepted.
    ''' </summary>
    Friend Shared Function StringToByteArray(ByVal strInput As String) As Byte()
        Dim q As Integer = 0
        Dim i As Integer = 0
        Dim bytes(strInput.Length / 2 - 1) As Byte
        Dim val As Int64
        While strInput.Length > q + 1
            val = Convert.ToInt32(strInput.Substring(q, 2), 16)
            bytes(i) = Convert.ToByte(val)
            q = q + 2
            i = i + 1
        End While
        Return bytes
    End Function

    ''' <summary>
    ''' Parses CSV text with the shared CsvAdapter, into a new table or into the table passed in;
    ''' Table is ByRef, so the caller's variable also receives a newly created table. The status
    ''' text shows a loading message, then the row count followed by the Loaded text. On a parse
    ''' error the message goes to a dialog, the cursor is restored and Nothing is returned, leaving
    ''' the loading text in place.
    ''' </summary>
    Friend Shared Function ConvertCSV(ByVal CsvData As String, Optional ByRef Table As DataTable = Nothing) As DataTable


        Dim CursorSave As Cursor

        pText.Text = ML.GetTxt("CSV", "Load")
        pText.Icon = DalleTro.Windows.Forms.IconStorage.GetIcon(DalleTro.Windows.Forms.Icons.Properties, 16)

        ' The saved cursor is put back on both the error path and the success path.
        CursorSave = Cursor.Current
        Cursor.Current = Cursors.WaitCursor
        Try
            If Table Is Nothing Then
                Table = CsvAdapter.CsvToTable(CsvData)
            Else
                CsvAdapter.CsvToTable(CsvData, Table)
            End If
        Catch ex As Exception
            DalleTro.Windows.Forms.DialogBox.Show(ex.Message, DalleTro.Windows.Forms.DialogBox.Styles.Error)
            Cursor.Current = CursorSave
            Return Nothing
        End Try
        Cursor.Current = CursorSave

        pText.Text = Table.Rows.Count.ToString.Trim & " " & ML.GetTxt("CSV", "Loaded")

        pText.Icon = DalleTro.Windows.Forms.IconStorage.GetIcon(DalleTro.Windows.Forms.Icons.Alert, 16)

        Return Table

    End Function




#End Region

#Region "Events"
    Private Shared Sub ServerWatcher_ServerConnectedChanged(ByVal sender As Object, ByVal e As ServerConnectedChangedEventArgs) Handles ServerWatcher.ServerConnectedChanged


        ' IIf gives index 1 when connected and 0 otherwise, choosing between the two icons loaded
        ' in InitializeStatus.
        pConnected.Icon = pConnectedIcons(IIf(e.Connected, 1, 0))

    End Sub
    Private Shared Sub tmrSignalRefresh_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrSignalRefresh.Tick
        ' The timer is paused while adapters are queried and re-enabled at the end, so the
        ' one-second interval starts again after each refresh.
        tmrSignalRefresh.Enabled = False
        Try
            Dim colAdapters As AdapterCollection = Networking.GetAdapters()
            Dim intAdapter, intSignal As Integer
            If colAdapters.Count > 0 Then
                For intAdapter = 0 To colAdapters.Count - 1

                    ' Only the first wireless adapter is rated; if adapters exist but none is
                    ' wireless, the icon keeps its previous value.
                    If colAdapters(intAdapter).IsWireless Then
                        intSignal = colAdapters(intAdapter).SignalStrengthInDecibels

                        ' Cases are tested top down, so a reading lands in the first band it
                        ' reaches: -75 dB fails >= -70 but passes >= -80 and shows icon 3, while
                        ' anything below -100 shows icon 0.
                        Select Case intSignal
                            Case Is >= -60
                                pSignal.Icon = pSignalIcons(5)
                            Case Is >= -70
                                pSignal.Icon = pSignalIcons(4)
                            Case Is >= -80
                                pSignal.Icon = pSignalIcons(3)
                            Case Is >= -90
                                pSignal.Icon = pSignalIcons(2)
                            Case Is >= -100
                                pSignal.Icon = pSignalIcons(1)
                            Case Else
                                pSignal.Icon = pSignalIcons(0)
                        End Select


                        Exit For
                    End If
                Next
            Else

                ' Having no adapters at all, like any exception while reading them, shows the
                ' no-signal icon.
                pSignal.Icon = pSignalIcons(0)
            End If
        Catch ex As Exception
            pSignal.Icon = pSignalIcons(0)
        End Try
        tmrSignalRefresh.Enabled = True

    End Sub
    ''' <summary>
    ''' Paint handler attached by FormatButtons that rounds each corner of a Button2: at every
    ''' corner it draws a border-colored pixel one step inside, then paints the corner pixel and its
    ''' two edge neighbours in the back color. The back-color lines come after the border line so
    ''' they overwrite the shared corner pixel.
    ''' </summary>
    Friend Shared Sub Button2_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)

        Dim btn As OpenNETCF.Windows.Forms.Button2 = sender
        Using penBorder As New Pen(btn.BorderColor), penBack As New Pen(btn.BackColor)
            e.Graphics.DrawLine(penBorder, 0, 0, 1, 1)
            e.Graphics.DrawLine(penBack, 0, 0, 0, 1)
            e.Graphics.DrawLine(penBack, 0, 0, 1, 0)

            e.Graphics.DrawLine(penBorder, btn.Width - 1, 0, btn.Width - 1 - 1, 1)
            e.Graphics.DrawLine(penBack, btn.Width - 1, 0, btn.Width - 1, 1)
            e.Graphics.DrawLine(penBack, btn.Width - 1, 0, btn.Width - 1 - 1, 0)

            e.Graphics.DrawLine(penBorder, btn.Width - 1, btn.Height - 1, btn.Width - 1 - 1, btn.Height - 1 - 1)
            e.Graphics.DrawLine(penBack, btn.Width - 1, btn.Height - 1, btn.Width - 1, btn.Height - 1 - 1)
            e.Graphics.DrawLine(penBack, btn.Width - 1, btn.Height - 1, btn.Width - 1 - 1, btn.Height - 1)


            e.Graphics.DrawLine(penBorder, 0, btn.Height - 1, 1, btn.Height - 1 - 1)
            e.Graphics.DrawLine(penBack, 0, btn.Height - 1, 0, btn.Height - 1 - 1)
            e.Graphics.DrawLine(penBack, 0, btn.Height - 1, 1, btn.Height - 1)
        End Using

    End Sub
    ''' <summary>
    ''' Keeps the first wireless adapter found; if there is none, NetAdapter is left unchanged.
    ''' </summary>
    Private Shared Sub RecreateNetAdapter()
        Dim colAdapters As AdapterCollection = Networking.GetAdapters()
        Dim intAdapter As Integer
        If colAdapters.Count > 0 Then
            For intAdapter = 0 To colAdapters.Count - 1
                If colAdapters(intAdapter).IsWireless Then
                    NetAdapter = colAdapters(intAdapter)
                    Exit For
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Adds the three status panels in display order (text, connection, signal), loads their icons
    ''' from embedded resources and starts the one-second signal timer. The connection icon starts
    ''' as the disconnected one until the watcher raises its event.
    ''' </summary>
    Private Shared Sub InitializeStatus()
        pText = New StatusPanel(StatusPanelType.Normal, "Text")
        pConnected = New StatusPanel(StatusPanelType.Icon, "Connected")
        pSignal = New StatusPanel(StatusPanelType.Icon, "Signal")

        pText.Width = 100
        pText.Alligning = True
        With Status.Panels
            .Add(pText)
            .Add(pConnected)
            .Add(pSignal)
        End With

        'Icons
        Dim sFiles() As String

        sFiles = New String() {"D_16x16 BW.ico", _
                               "D_16x16.ico"}
        RetrieveIcons(pConnectedIcons, sFiles)

        sFiles = New String() {"Signal0.ico", _
                               "Signal1.ico", _
                               "Signal2.ico", _
                               "Signal3.ico", _
                               "Signal4.ico", _
                               "Signal5.ico"}
        RetrieveIcons(pSignalIcons, sFiles)

        pConnected.Icon = pConnectedIcons(0)


        tmrSignalRefresh = New Timer
        With tmrSignalRefresh
            .Interval = 1000
            .Enabled = True
        End With
    End Sub
    ''' <summary>
    ''' Resource names are the assembly name, a dot and the file name. IconsField needs at least as
    ''' many slots as FileNames, which holds for both arrays filled in InitializeStatus (2 and 6).
    ''' </summary>
    Private Shared Sub RetrieveIcons(ByRef IconsField() As Icon, ByVal FileNames() As String)
        Dim ExecutingAssembly As Assembly = Assembly.GetExecutingAssembly()
        Dim sFileName As String
        Dim intIcon As Integer = 0
        For Each sFileName In FileNames
            IconsField(intIcon) = New Icon(ExecutingAssembly.GetManifestResourceStream(ExecutingAssembly.GetName.Name & "." & sFileName))
            intIcon += 1
        Next

    End Sub
    Private Shared Sub LoadForms()
        frmLoader = New frmLoader

        FormatButtons(frmLoader)
        LoadOtherTexts()
    End Sub

    ''' <summary>
    ''' Walks the control tree recursively, styling every Button2 and attaching Button2_Paint;
    ''' children of a Button2 are not searched. Each call adds another Paint handler to the buttons
    ''' it finds.
    ''' </summary>
    Private Shared Sub FormatButtons(ByRef Control As Control)
        Dim ctl As Control

        For Each ctl In Control.Controls

            If TypeOf (ctl) Is OpenNETCF.Windows.Forms.Button2 Then
                Dim btn As OpenNETCF.Windows.Forms.Button2 = ctl
                btn.ActiveForeColor = Color.Red
                btn.BackColor = Color.FromArgb(225, 225, 210)
                btn.BorderColor = Color.Blue
                btn.DisabledBackColor = Color.FromArgb(225, 225, 210)

                AddHandler btn.Paint, AddressOf Button2_Paint

            Else
                If ctl.Controls.Count > 0 Then
                    FormatButtons(ctl)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Asks the kernel to reboot through IOCTL_HAL_REBOOT with no input or output buffers.
    ''' </summary>
    Friend Shared Sub SoftReset()
        KernelIoControl(IOCTL_HAL_REBOOT, IntPtr.Zero, 0, IntPtr.Zero, 0, 0)
    End Sub
    ''' <summary>
    ''' SetCleanRebootFlag marks the next boot as a clean one before the same reboot request is
    ''' sent; Nothing is passed as IntPtr.Zero, and the Int32 result becomes True when it is
    ''' nonzero.
    ''' </summary>
    Friend Shared Function HardReset() As Boolean
        SetCleanRebootFlag()
        Return KernelIoControl(IOCTL_HAL_REBOOT, Nothing, 0, Nothing, 0, 0)
    End Function

#Region "Language"
    ''' <summary>
    ''' Registers only frmLoader with the language module, lets ML switch to the current language,
    ''' then sets each registered form's caption from the section named after that form.
    ''' </summary>
    Private Shared Sub LoadOtherTexts()
        ML.alForms.Clear()
        ML.AddForm(frmLoader, False)


        ML.SwitchLanguage()

        LoadCaptions(ML.alForms)
    End Sub
    ''' <summary>
    ''' A form's caption comes from the key Text. Each control kind selected by the flags (labels,
    ''' Button2, GroupBox, CheckBox) reads the key equal to its Name, with an empty fallback. It
    ''' recurses into every child container, whether or not that container itself matched.
    ''' </summary>
    Friend Shared Sub FormatForm(ByRef frm As Control, ByVal section As String, ByVal lbl As Boolean, ByVal btn As Boolean, ByVal grb As Boolean, ByVal ckb As Boolean)
        Dim ctl As Control

        If TypeOf frm Is Form Then
            frm.Text = ML.GetTxt(section, "Text", "")
        End If

        For Each ctl In frm.Controls
            If (lbl AndAlso TypeOf ctl Is Label) OrElse (btn AndAlso TypeOf ctl Is OpenNETCF.Windows.Forms.Button2) _
                OrElse (grb AndAlso TypeOf ctl Is OpenNETCF.Windows.Forms.GroupBox) OrElse (ckb AndAlso TypeOf ctl Is System.Windows.Forms.CheckBox) Then
                ctl.Text = ML.GetTxt(section, ctl.Name, "")
            End If
            If (Not ctl.Controls Is Nothing) AndAlso ctl.Controls.Count > 0 Then
                FormatForm(ctl, section, lbl, btn, grb, ckb)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Each form's Name is the section and Text the key, so a form named frmLoader reads its
    ''' caption from the frmLoader section.
    ''' </summary>
    Friend Shared Sub LoadCaptions(ByVal frms As ArrayList)
        For Each frm As Form In frms
            frm.Text = ML.GetTxt(frm.Name, "Text", "")
        Next

    End Sub

#End Region


    ''' <summary>
    ''' Starts the executable with no arguments, waiting for it to finish only when asked to.
    ''' </summary>
    Friend Shared Sub RunProgram(ByVal sExeName As String, ByVal bWaitForExecutionToFinish As Boolean)
        If bWaitForExecutionToFinish Then
            Process.CreateProcWait(sExeName, "", Nothing)
        Else
            Process.CreateProc(sExeName, "", Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Both branches wait for wceload.exe to finish. A silent install strips any quotes from the
    ''' name and wraps it in new ones after /noui /silent, so a path with spaces stays one argument.
    ''' An interactive install passes the name unchanged.
    ''' </summary>
    Friend Shared Sub InstallCABFile(ByVal sCabName As String, ByVal bSilent As Boolean)
        If bSilent Then
            Process.CreateProcWait("\windows\wceload.exe", "/noui /silent """ & Replace(sCabName, """", "") & """", Nothing)
        Else
            Process.CreateProcWait("\windows\wceload.exe", sCabName, Nothing)
        End If
    End Sub
#End Region

End Class
