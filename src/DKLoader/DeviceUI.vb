Imports System.Runtime.InteropServices

''' <summary>
''' Shows or hides the Start icon and the SIP button on whichever window is in the foreground,
''' through the shell's SHFullScreen call. The four public subs each pass a fixed visibility to one
''' of two private setters. Those setters look up the foreground window anew on every call and send
''' it one show or hide flag. No state is kept between calls.
''' </summary>
Friend Class DeviceUI

#Region "P/Invoke Definitions"
    Private Const SHFS_SHOWSTARTICON As Integer = &H10
    Private Const SHFS_HIDESTARTICON As Integer = &H20
    Private Const SHFS_SHOWTASKBAR As Integer = &H1
    Private Const SHFS_HIDETASKBAR As Integer = &H2
    Private Const SHFS_SHOWSIPBUTTON As Integer = &H4
    Private Const SHFS_HIDESIPBUTTON As Integer = &H8

    <DllImport("aygshell.dll", SetLastError:=True)> _
    Private Shared Function SHFullScreen(ByVal hwndRequester As IntPtr, ByVal dwState As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

#End Region

#Region "P/Invoke Abstraction Layer"
    Public Shared Sub HideSIPButton()
        SetSIPButtonVisible(False)
    End Sub

    Public Shared Sub ShowSIPButton()
        SetSIPButtonVisible(True)
    End Sub

    Public Shared Sub HideStartButton()
        SetStartButtonVisible(False)
    End Sub

    Public Shared Sub ShowStartButton()
        SetStartButtonVisible(True)
    End Sub

    ''' <summary>
    ''' Gets its result from SHFullScreen, or False if no foreground window is found; the public
    ''' wrappers discard it.
    ''' </summary>
    Private Shared Function SetSIPButtonVisible(ByVal visible As Boolean) As Boolean
        Dim ret As Boolean
        Dim handle As IntPtr = GetForegroundWindow()

        ' A zero handle means no foreground window, so the call is skipped and ret stays at its
        ' default False.
        If Not (handle.Equals(IntPtr.Zero)) Then
            If (visible) Then
                ret = SHFullScreen(handle, SHFS_SHOWSIPBUTTON)
            Else
                ret = SHFullScreen(handle, SHFS_HIDESIPBUTTON)
            End If
        Else
            'Invalid window handle
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Follows the same handle check and False default as SetSIPButtonVisible, using the Start icon
    ''' flags.
    ''' </summary>
    Private Shared Function SetStartButtonVisible(ByVal visible As Boolean) As Boolean
        Dim ret As Boolean
        Dim handle As IntPtr = GetForegroundWindow()

        If Not (handle.Equals(IntPtr.Zero)) Then
            If (visible) Then
                ret = SHFullScreen(handle, SHFS_SHOWSTARTICON)
            Else
                ret = SHFullScreen(handle, SHFS_HIDESTARTICON)
            End If
        Else
            'Invalid window handle
        End If

        Return ret
    End Function

#End Region

End Class
