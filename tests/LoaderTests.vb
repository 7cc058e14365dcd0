Imports System.Collections.Concurrent
Imports System.Threading
Imports DKLoader

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<Collection("Windows")>
Public Class LoaderTests
    ''' <summary>
    ''' Passed as Answer, so any dialog during a run throws inside Run's poll loop and fails the
    ''' test.
    ''' </summary>
    Private Shared Function NoDialog(ByVal Text As String) As String
        Throw New Xunit.Sdk.XunitException("Unexpected dialog: " & Text)
    End Function

    <Fact>
    Public Sub StartsWithSettingsTextsAndStatus()
        Using r As New LoaderRun("V_1.0")
            ' This signal strength is what should select pSignalIcons(4) in the check below.
            Environment.SetEnvironmentVariable("WLAN_DBM", "-65")
            ' Only the .txt settings exist at start; the asserts after the run expect its values
            ' in a new .xml and the .txt removed.
            File.Delete(Path.Combine(LoaderRun.AppPath, "DKLoader.Configuration.xml"))
            r.WriteSettings("0", "V_7.0", "0", ".txt")
            Dim Texts As String = ""
            r.Run(Sub(frm)
                      ' pConnectedIcons is private and shared, so it is read by reflection.
                      Dim Icons As Icon() = CType(GetType(MAIN).GetField("pConnectedIcons", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Icon())
                      Texts = frm.Text & "|" & frm.Controls("lblInf").Text & "|" & frm.Controls("btnTestML").Text & "|" & frm.Controls("btnProdML").Text & "|" & frm.Controls("btnProdML").Visible
                      Assert.Same(frm, MAIN.Status.Parent)
                      ' The connection icon can change after OnReady is first called, so the test
                      ' waits up to 5 s for it.
                      Assert.True(SpinWait.SpinUntil(Function() MAIN.pConnected.Icon Is Icons(1), 5000), "the connection icon stays off")
                      Assert.Same(MAIN.pSignalIcons(4), MAIN.pSignal.Icon)
                      ' ConvertCSV runs on the form's thread; a header line plus two rows is
                      ' expected to report two records.
                      frm.Invoke(Sub() MAIN.ConvertCSV("URL,Path" & vbLf & "a,b" & vbLf & "c,d"))
                      Assert.Equal("2 Datensätze geladen", MAIN.pText.Text)
                      ' Closing is posted rather than done inline, so OnReady returns to Run's
                      ' loop; the closed window then ends Main.
                      frm.BeginInvoke(New MethodInvoker(AddressOf frm.Close))
                  End Sub, AddressOf NoDialog)
            ' Cleared again so later tests don't see the signal value.
            Environment.SetEnvironmentVariable("WLAN_DBM", Nothing)
            Assert.Equal("DKLoader|Status:|Testsystem|Echtsystem|True", Texts)
            Assert.False(File.Exists(Path.Combine(LoaderRun.AppPath, "DKLoader.Configuration.txt")))
            Assert.Equal("V_7.0", LoaderRun.StoredVersion("CommunicationTest"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdatesWhenTheServersVersionDiffers()
        Using r As New LoaderRun("V_2.0")
            r.StartServer()
            r.WriteSettings("0", "V_1.0", "0")
            ' A file that can't be stored ends the update before the version is set.
            Directory.Delete(r.Device)
            r.Run(Sub(frm) LoaderRun.Click(frm, "btnProdML"), Function(Text) "OK")
            ' Only the one error dialog may appear, and it is answered with "OK".
            Assert.StartsWith("Error: Datendownload nicht möglich", r.Dialogs.Single)
            Assert.Equal("V_1.0", LoaderRun.StoredVersion("CommunicationProd"))
            ' The failure must come before the server is told the new version.
            Assert.False(r.ServerSaid("DKLOADER_SET_VERSION"))

            Directory.CreateDirectory(r.Device)
            ' Clearing the log makes the GET check below see only the second run's requests.
            SyncLock r.ServerLog : r.ServerLog.Clear() : End SyncLock
            r.Run(Sub(frm) LoaderRun.Click(frm, "btnProdML"), AddressOf NoDialog)
            Assert.Equal(File.ReadAllBytes(Path.Combine(r.Release, "Setup.CAB")), File.ReadAllBytes(Path.Combine(r.Device, "Setup.CAB")))
            Assert.Equal("Hallo", File.ReadAllText(Path.Combine(r.Device, "Hallo.txt")))
            ' The part from " (" on is cut off, so only the file names are compared, in manifest
            ' order.
            Assert.Equal({"GET Hallo.txt", "GET Setup.CAB"}, r.ServerLog.Where(Function(l) l.StartsWith("GET ")).Select(Function(l) l.Substring(0, l.IndexOf(" ("))))
            Assert.Equal("V_2.0", LoaderRun.StoredVersion("CommunicationProd"))
            ' Only the Prod section takes the new version; the Test section keeps V_1.0.
            Assert.Equal("V_1.0", LoaderRun.StoredVersion("CommunicationTest"))
            Assert.True(r.ServerSaid("DKLOADER_SET_VERSION ||V_2.0|"))
            ' The program flagged to start gets no arguments.
            Assert.True(SpinWait.SpinUntil(Function() File.Exists(r.Program & ".args") AndAlso New FileInfo(r.Program & ".args").Length > 0, 10000))
            Assert.Equal("0", File.ReadAllText(r.Program & ".args").Trim)
        End Using
    End Sub

    <Fact>
    Public Sub SameVersionDownloadsNothing()
        Using r As New LoaderRun("V_1.0", ColdBoot:="1")
            r.StartServer()
            r.WriteSettings("0", "V_1.0", "0")
            r.Run(Sub(frm) LoaderRun.Click(frm, "btnTestML"), AddressOf NoDialog)
            ' Versions match, so nothing reaches the device folder.
            Assert.Empty(Directory.GetFiles(r.Device))
            Assert.True(r.ServerSaid("DKLOADER_GET_VERSION ||V_1.0|"))
            Assert.False(r.ServerSaid("DKLOADER_SET_VERSION"))
        End Using
    End Sub

    <Fact>
    Public Sub AutoLoginStartsTheProdUpdate()
        Using r As New LoaderRun("V_2.0")
            r.StartServer()
            ' AutoLogin "1" starts the update with no click, so no OnReady is given.
            r.WriteSettings("1", "V_1.0", "0")
            ' While the first ping is still out, the loader asks to retry. The update ends in
            ' Application.Exit before the message loop runs; the program then ends, but on the test's
            ' UI thread the loop stays, so the run is over once the new version is stored.
            r.Run(Nothing, Function(Text)
                               Assert.Equal("Der Server ist nicht erreichbar. Erneut versuchen?", Text)
                               ' Retry is only answered once the watcher reports the server, so
                               ' the retry can succeed.
                               While Not LoaderRun.Connected()
                                   Thread.Sleep(100)
                               End While
                               Return "Wieder"
                           End Function, Function() r.ServerSaid("DKLOADER_SET_VERSION: ") AndAlso MAIN.Version_Prod = "V_2.0")
            Assert.True(File.Exists(Path.Combine(r.Device, "Hallo.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub SecureRemotingSendsTheCertificatesHash()
        Using r As New LoaderRun("V_2.0")
            r.StartServer()
            r.WriteSettings("0", "V_1.0", "1")
            ' This certificate differs from the release's Mobile.P12, which the server expects to
            ' match.
            File.WriteAllText(Path.Combine(LoaderRun.AppPath, "Mobile.P12"), "another certificate")
            ' The certificate question is declined with "Nein"; the system error that follows is
            ' answered "OK".
            r.Run(Sub(frm) LoaderRun.Click(frm, "btnProdML"), Function(Text) If(Text.Contains("not accepted"), "Nein", "OK"))
            Assert.Equal(2, r.Dialogs.Count)
            Assert.Equal("4712: The device's certificate is not accepted.", r.Dialogs(0))
            Assert.StartsWith("Systemfehler: ", r.Dialogs(1))
            ' After the rejection, nothing is downloaded.
            Assert.Empty(Directory.GetFiles(r.Device))

            ' With the matching certificate in place, the second run goes through.
            File.Copy(Path.Combine(r.Release, "Mobile.P12"), Path.Combine(LoaderRun.AppPath, "Mobile.P12"), True)
            r.WriteSettings("0", "V_1.0", "1")
            r.Run(Sub(frm) LoaderRun.Click(frm, "btnTestML"), AddressOf NoDialog)
            Assert.Equal("V_2.0", LoaderRun.StoredVersion("CommunicationTest"))
            Assert.True(r.ServerSaid("DKLOADER_SET_VERSION: the device set its version"))
        End Using
    End Sub

    <Fact>
    Public Sub StoppedServerOffersRetryThenEnds()
        Using r As New LoaderRun("V_2.0")
            ' No server is started, so the first request fails.
            r.WriteSettings("0", "V_1.0", "0")
            ' "Zurück" declines the retry; any later dialog is answered "OK".
            r.Run(Sub(frm) LoaderRun.Click(frm, "btnTestML"), Function(Text) If(Text.StartsWith("Fehler bei der Kommunikation"), "Zurück", "OK"))
            Assert.Equal("Fehler: Fehler bei der Kommunikation mit dem Server. Erneut versuchen?", r.Dialogs(0))
            Assert.StartsWith("Systemfehler: ", r.Dialogs(1))
            ' The failed run leaves the stored version unchanged.
            Assert.Equal("V_1.0", LoaderRun.StoredVersion("CommunicationTest"))
        End Using
    End Sub

    <Fact>
    Public Sub AsyncScriptsAnswerTheCallerWithThePayload()
        Using r As New LoaderRun("V_2.0")
            Dim Url As String = "http://127.0.0.1:" & r.Port & "/remws/remoting.asmx"
            Dim Answers As New BlockingCollection(Of String)
            ' Each result comes through the callback; waiting at most 30 s keeps a missing answer
            ' from hanging the test.
            Dim Answer As Func(Of String) = Function()
                                                Dim s As String = Nothing
                                                Assert.True(Answers.TryTake(s, 30000), "no answer")
                                                Return s
                                            End Function
            ' No server yet: the caller is told ERROR.
            OnUiThread(Sub() Call New DatakeyScripter(Url).ExecuteScript(Sub(s) Answers.Add(s), "DKLOADER_GET_VERSION")).Wait()
            Assert.Equal("ERROR", Answer())

            r.StartServer()
            ' Copies the release's certificate, the one the secure run in the test above needed.
            File.Copy(Path.Combine(r.Release, "Mobile.P12"), Path.Combine(LoaderRun.AppPath, "Mobile.P12"), True)
            ' The answer begins with the manifest's values joined by "|", then the CSV header of
            ' the file list. Only the start is compared, since rows follow.
            Dim Payload As String = "V_2.0|" & r.Program & "|1|0|0||URL,Path,Size,Execute"
            OnUiThread(Sub() Call New DatakeyScripter(Url).ExecuteScript(Sub(s) Answers.Add(s), "DKLOADER_GET_VERSION")).Wait()
            Assert.StartsWith(Payload, Answer())
            ' The secure scripter must return the same payload.
            OnUiThread(Sub() Call New SDatakeyScripter(Url).ExecuteScript(Sub(s) Answers.Add(s), "DKLOADER_GET_VERSION")).Wait()
            Assert.StartsWith(Payload, Answer())
        End Using
    End Sub

    <Fact>
    Public Sub TextsComeFromTheLanguageFile()
        ML.FileName = Path.Combine(LoaderRun.AppPath, "DKLoader.Language.DE.xml")
        Assert.Equal("Fehler", ML.GetTxt("Errors", "Caption"))
        ' The third argument is not used when the key is found.
        Assert.Equal("Warnung", ML.GetTxt("Warnings", "Caption", "x"))
        ' A missing key returns the given default.
        Assert.Equal("Zurück", ML.GetTxt("Buttons", "Missing", "Zurück"))
        ' A missing section with no default gives an empty string.
        Assert.Equal("", ML.GetTxt("Missing", "Caption"))
    End Sub
End Class
