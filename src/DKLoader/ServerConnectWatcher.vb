Imports OpenNETCF.Net.NetworkInformation
Imports System.Threading
Public Class ServerConnectWatcher
    Private bServerConnected As Boolean = False
    Private bFreshConnected As Boolean = False
    Private bPinging As Boolean = False
    Private bEnabled As Boolean = False
    Private sIP As String = "127.0.0.1"

    Private bFirstPing As Boolean = True

    ''' <summary>
    ''' Thread-pool timer: first tick after 1 s, then one every 5 s; each tick only launches a ping
    ''' thread.
    ''' </summary>
    Private WithEvents tmrPing As System.Threading.Timer
    ''' <summary>
    ''' Windows Forms timer, so its ticks and the ServerConnectedChanged event run on the UI thread;
    ''' it runs only while Enabled is True.
    ''' </summary>
    Private WithEvents tmrCheckStatus As Windows.Forms.Timer
    Private MyPinger As New OpenNETCF.Net.NetworkInformation.Ping
    Private MyPingerReply As OpenNETCF.Net.NetworkInformation.PingReply


    Friend Event ServerConnectedChanged(ByVal sender As Object, ByVal e As ServerConnectedChangedEventArgs)

    Friend Sub New(ByVal IP As String)
        sIP = IP
        tmrPing = New System.Threading.Timer(AddressOf tmrPing_Tick, Nothing, 1000, 5000)
        tmrCheckStatus = New Windows.Forms.Timer
        tmrCheckStatus.Interval = 1000
        tmrCheckStatus.Enabled = False
    End Sub

    ''' <summary>
    ''' Returns the latest ping result at once; this can differ from the value last reported by
    ''' ServerConnectedChanged until the next status tick.
    ''' </summary>
    Friend ReadOnly Property ServerConnected() As Boolean
        Get
            Return bFreshConnected
        End Get
    End Property
    Friend Property IP() As String
        Get
            Return sIP
        End Get
        Set(ByVal value As String)
            sIP = value
        End Set
    End Property
    Friend Property Enabled() As Boolean
        Get
            Return bEnabled
        End Get
        Set(ByVal value As Boolean)
            bEnabled = value
            tmrCheckStatus.Enabled = value
        End Set
    End Property
    Private Sub tmrPing_Tick(ByVal State As Object)
        If bEnabled = False Then Exit Sub
        ' bPinging keeps at most one ping thread running; Ping clears it in its Finally.
        If bPinging Then Exit Sub
        bPinging = True
        Dim t As New Thread(AddressOf Ping)
        t.Start()
    End Sub
    Private Sub tmrCheckStatus_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrCheckStatus.Tick
        ' Raises the event only on a change, comparing the last reported state with the latest
        ' ping result.
        If bServerConnected <> bFreshConnected Then
            bServerConnected = bFreshConnected
            RaiseEvent ServerConnectedChanged(Me, New ServerConnectedChangedEventArgs(bServerConnected))
        End If
    End Sub

    Private Sub Ping()
        ' Only the first ping is sent unconditionally. Later pings are sent only while pSignal
        ' shows an icon other than pSignalIcons(0). Otherwise, if a window is active, the state is
        ' set to disconnected without pinging. A failed send, or one that times out after 2 s,
        ' also counts as disconnected.
        Dim bKeepGoing As Boolean = bFirstPing
        Try
            If bFirstPing Or (MAIN.pSignal.Icon(-1) IsNot Nothing And MAIN.pSignal.Icon(-1) IsNot MAIN.pSignalIcons(0)) Then
                bFirstPing = False
                MyPingerReply = MyPinger.Send(IP, 2000)
                bFreshConnected = MyPingerReply.Status = IPStatus.Success
            Else
                If MAIN.ActiveWindow IsNot Nothing Then bFreshConnected = False
            End If
        Catch EX As Exception
            bFreshConnected = False
        Finally
            ' DoEvents runs only after the first ping.
            If bKeepGoing Then System.Windows.Forms.Application.DoEvents()
            bPinging = False
        End Try
    End Sub
End Class

Friend Class ServerConnectedChangedEventArgs
    Private bConnected As Boolean = False
    Friend Sub New(ByVal Connected As Boolean)
        bConnected = Connected
    End Sub
    Friend ReadOnly Property Connected() As Boolean
        Get
            Return bConnected
        End Get
    End Property
End Class
