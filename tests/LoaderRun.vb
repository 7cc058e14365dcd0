Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports DalleTro.Configuration
Imports DKLoader

''' <summary>
''' Starts of DKLoader (MAIN.Main on a UI thread of its own) in the program's folder against the
''' Datakey server stand-in, which serves a release folder of its own; dialogs are answered and
''' kept as "caption: text".
''' </summary>
Friend Class LoaderRun
    Implements IDisposable

    Friend Shared ReadOnly AppPath As String = Path.GetDirectoryName(GetType(MAIN).Assembly.Location)
    Friend ReadOnly Release As String = Path.Combine(Path.GetTempPath(), "DKLoaderTests." & Guid.NewGuid.ToString("N"))
    Friend ReadOnly Device As String = Path.Combine(Release, "device")
    Friend ReadOnly Port As Integer
    Friend ReadOnly Program As String = Path.Combine(Release, "start.sh")
    Friend ReadOnly Dialogs As New List(Of String)
    Friend ReadOnly ServerLog As New List(Of String)
    Private Server As Diagnostics.Process

    ''' <summary>
    ''' A release of this version with a plain file and a CAB flagged to run; its program (Program)
    ''' writes how many arguments it got to Program.args.
    ''' </summary>
    Friend Sub New(ByVal Version As String, Optional ByVal ColdBoot As String = "0")
        Directory.CreateDirectory(Device)
        File.WriteAllText(Path.Combine(Release, "Hallo.txt"), "Hallo")
        File.WriteAllBytes(Path.Combine(Release, "Setup.CAB"), New Byte() {77, 83, 67, 70, 0, 1, 2, 255})
        File.WriteAllText(Path.Combine(Release, "Mobile.P12"), "certificate")
        File.WriteAllText(Program, "#!/bin/sh" & vbLf & "echo $# > ""$0.args""" & vbLf)
        Diagnostics.Process.Start("chmod", "+x " & Program).WaitForExit()
        File.WriteAllLines(Path.Combine(Release, "manifest.txt"), {"Version=" & Version, "Program=" & Program, "Start=1", "WarmBoot=0", "ColdBoot=" & ColdBoot,
            "File=Hallo.txt;" & Path.Combine(Device, "Hallo.txt") & ";0", "File=Setup.CAB;" & Path.Combine(Device, "Setup.CAB") & ";1"})
        Dim Free As New TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        Port = CType(Free.LocalEndpoint, IPEndPoint).Port
        Free.Stop()
    End Sub

    Friend Sub StartServer()
        Dim psi As New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(AppPath, "DatakeyServer.exe") & """ " & Port & " """ & Release & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Server = Diagnostics.Process.Start(psi)
        AddHandler Server.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock ServerLog : ServerLog.Add(e.Data) : End SyncLock
        Server.BeginOutputReadLine()
        While Not ServerSaid("Datakey server stand-in on")
            Thread.Sleep(50)
        End While
    End Sub

    Friend Function ServerSaid(ByVal Start As String) As Boolean
        SyncLock ServerLog
            Return ServerLog.Any(Function(l) l.StartsWith(Start))
        End SyncLock
    End Function

    ''' <summary>The settings file (.xml, or .txt to replace it) pointing at this run's server.</summary>
    Friend Sub WriteSettings(ByVal AutoLogin As String, ByVal Version As String, ByVal Secure As String, Optional ByVal Extension As String = ".xml")
        Dim Url As String = "http://127.0.0.1:" & Port & "/remws/remoting.asmx"
        Dim Section As String = " Version=""" & Version & """ Remoting=""" & Url & """ SRemoting=""" & Url & """ SecureRemoting=""" & Secure & """ />"
        File.WriteAllText(Path.Combine(AppPath, "DKLoader.Configuration" & Extension), "<Configuration><General Language=""DE"" IP=""127.0.0.1"" CSVDelimiter="","" AutoLogin=""" & AutoLogin & """ />" &
            "<CommunicationProd" & Section & "<CommunicationTest" & Section & "</Configuration>")
    End Sub

    Friend Shared Function StoredVersion(ByVal Section As String) As String
        Dim cfg As New Configer(Path.Combine(AppPath, "DKLoader.Configuration.xml"))
        cfg.Load()
        Return cfg("Version", Section)
    End Function

    ''' <summary>
    ''' Runs MAIN.Main until it ends. OnReady is called once the window shows, the server shows as
    ''' reachable and the signal icon is set; Answer gives the caption of the button to press for a
    ''' dialog's text. With Done, the run is over once it is true, and the UI thread is left behind.
    ''' </summary>
    Friend Sub Run(ByVal OnReady As Action(Of Form), ByVal Answer As Func(Of String, String), Optional ByVal Done As Func(Of Boolean) = Nothing)
        ' MAIN's first use creates its status field, so it comes on the UI thread as well.
        OnUiThread(Sub() MAIN.ServerWatcher = Nothing).Wait()
        ' A window closed by the run before disposes the status field with it.
        Dim Started As Task = OnUiThread(Sub()
                                             MAIN.Status = New DalleTro.Windows.Forms.StatusField
                                             MAIN.Main()
                                         End Sub)
        Dim Handled As New HashSet(Of Form)
        Dim Deadline As DateTime = Now.AddSeconds(60)
        While Not Started.IsCompleted
            If Done IsNot Nothing AndAlso Done() Then
                StartUiThread()
                Return
            End If
            Assert.True(Now < Deadline, "DKLoader did not end; dialogs: " & String.Join(" / ", Dialogs))
            For Each Dialog As Form In OpenDialogs(Handled)
                Handled.Add(Dialog)
                Dialogs.Add(Dialog.Text & ": " & TextOf(Dialog))
                Press(Dialog, Answer(TextOf(Dialog)))
            Next
            Dim frm As Form = MAIN.ActiveWindow
            If OnReady IsNot Nothing AndAlso frm IsNot Nothing AndAlso frm.Visible AndAlso Connected() AndAlso MAIN.pSignal.Icon IsNot Nothing Then
                OnReady(frm)
                OnReady = Nothing
            End If
            Thread.Sleep(100)
        End While
        Started.Wait()
    End Sub

    Friend Shared Function Connected() As Boolean
        Return MAIN.ServerWatcher IsNot Nothing AndAlso MAIN.ServerWatcher.ServerConnected
    End Function

    ''' <summary>Presses a button of the loader's window as the user does.</summary>
    Friend Shared Sub Click(ByVal frm As Form, ByVal Name As String)
        Dim btn As Button = CType(frm.Controls(Name), Button)
        frm.BeginInvoke(New MethodInvoker(AddressOf btn.PerformClick))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Server IsNot Nothing AndAlso Not Server.HasExited Then Server.Kill()
        Directory.Delete(Release, True)
    End Sub
End Class
