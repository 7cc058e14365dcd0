Imports DalleTro.Windows.Forms

Public Class frmLoader
    ''' <summary>
    ''' Entries are keyed 0, 1, 2… in the order they are added, so the download loop in CheckVersion
    ''' can read them back by position; CheckVersion clears the table before each parse.
    ''' </summary>
    Private htFiles As New Hashtable
    ''' <summary>
    ''' ActVersion holds the stored version for the chosen environment; ServerVersion comes from the
    ''' server reply, and the two are compared to decide whether files are downloaded.
    ''' </summary>
    Private ActVersion, ServerVersion As String
    ''' <summary>
    ''' Both are filled from reply fields 3 and 4, and a value of 1 triggers a reset; ColdBoot is
    ''' tested first, so when both are 1 only HardReset runs.
    ''' </summary>
    Private WarmBoot, ColdBoot As Integer
    Private iExecute As Integer
    Private AppExecName As String
    ''' <summary>
    ''' One entry per row of the server's file list: source URL, local target path, expected size
    ''' used for progress, and a flag where 1 means run or install after download.
    ''' </summary>
    Private Structure FileItem
        Friend sFrom As String
        Friend sTo As String
        Friend lSize As Long
        Friend iExecute As Integer
    End Structure

    ''' <summary>
    ''' Points both scripters at the test endpoints, checks and updates files, and on success stores
    ''' the server version into Version_Test before resetting, launching the configured program, or
    ''' exiting.
    ''' </summary>
    Private Sub btnTestML_Click(sender As Object, e As EventArgs) Handles btnTestML.Click
        DisableButtons()
        Scripter = New DatakeyScripter(URL_Test)
        SecureScripter = New SDatakeyScripter(SURL_Test)
        ActVersion = Version_Test
        ' On failure the handler returns with both buttons still disabled.
        If Not CheckVersion(IsRemotingSecured_Test) Then Exit Sub
        Version_Test = ServerVersion
        If ColdBoot = 1 Then
            HardReset()
            Application.Exit()
        ElseIf WarmBoot = 1 Then
            SoftReset()
            Application.Exit()
        End If
        ' Reply field 2 decides whether the program named in field 1 is started before exit.
        If iExecute = 1 Then
            RunProgram(AppExecName, False)
        End If
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Same sequence as the test handler but with production endpoints and Version_Prod;
    ''' frmLoader_Load also calls it directly when AutoLogin is "1".
    ''' </summary>
    Private Sub btnProdML_Click(sender As Object, e As EventArgs) Handles btnProdML.Click
        DisableButtons()
        Scripter = New DatakeyScripter(URL_Prod)
        SecureScripter = New SDatakeyScripter(SURL_Prod)
        ActVersion = Version_Prod
        If Not CheckVersion(IsRemotingSecured_Prod) Then Exit Sub
        Version_Prod = ServerVersion
        If ColdBoot = 1 Then
            HardReset()
            Application.Exit()
        ElseIf WarmBoot = 1 Then
            SoftReset()
            Application.Exit()
        End If
        If iExecute = 1 Then
            RunProgram(AppExecName, False)
        End If
        Application.Exit()
    End Sub
    Private Sub DisableButtons()
        btnTestML.Enabled = False
        btnProdML.Enabled = False
    End Sub
    Private Sub EnableButtons()
        btnTestML.Enabled = True
        btnProdML.Enabled = True
    End Sub
    ''' <summary>
    ''' Sends the current version and device MAC to DKLOADER_GET_VERSION and loads the reply into
    ''' the form's fields. If the versions differ, it downloads and runs the listed files, then
    ''' reports the new version through DKLOADER_SET_VERSION; it returns False if parsing or any
    ''' download fails.
    ''' </summary>
    Private Function CheckVersion(ByVal bSecured As Boolean) As Boolean
        Dim sScriptResult As String = ""
        Dim saParams(2) As String
        Dim tChangeRow As DataTable
        Dim drChangeRow As DataRow
        Dim f As FileItem
        Dim sResults() As String
        Dim iFile As Integer
        Me.Refresh()
        UpdateStatusText("Versionsabgleich läuft...")
        ' 1. execute script with params and check result
        saParams(0) = ActVersion
        saParams(1) = DeviceMAC
        If bSecured Then
            ' The argument starts with two pipes, so ActVersion "3" and MAC "AB" give "||3|AB".
            sScriptResult = SecureScripter.ExecuteScriptRaw("DKLOADER_GET_VERSION", "||" & ActVersion & "|" & DeviceMAC, True)
        Else
            sScriptResult = Scripter.ExecuteScriptRaw("DKLOADER_GET_VERSION", "||" & ActVersion & "|" & DeviceMAC, True)
        End If

        Try
            ' 2. split result and convert csv to datatable
            '    else end
            sResults = sScriptResult.Split("|")
            htFiles.Clear()
            ServerVersion = sResults(0)
            AppExecName = sResults(1)
            iExecute = CInt(sResults(2))
            WarmBoot = sResults(3)
            ColdBoot = sResults(4)
            Dim sFiles As String = sResults(6)

            ' Reply field 6 is turned into a table, and columns 0 to 3 are read by position into
            ' each FileItem.
            tChangeRow = ConvertCSV(sFiles, Nothing)

            ' 3. for each line add file objects as to be updated
            For Each drChangeRow In tChangeRow.Rows
                f.sFrom = drChangeRow.Item(0)
                f.sTo = drChangeRow.Item(1)
                f.lSize = drChangeRow.Item(2)
                f.iExecute = drChangeRow.Item(3)
                ' FileItem is a structure, so each Add stores its own boxed copy even though f is
                ' reused for every row.
                htFiles.Add(htFiles.Count, f)
            Next
        Catch eFEx As Exception
            ' Any parse or conversion error shows the message, requests exit and returns False.
            DialogBox.Show(eFEx.Message, DialogBox.Styles.Information, "Systemfehler", 0, Nothing)
            Application.Exit()
            Return False
        End Try
        Me.Refresh()
        Application.DoEvents()
        ' This is a plain string comparison, so "1.0" and "1.00" count as different and lead to a
        ' full update.
        If ActVersion = ServerVersion Then
            'no update needed
        Else
            ' 4. for each file download it and
            '    - execute it when flagged

            For iFile = 0 To htFiles.Count - 1
                f = htFiles(iFile)
                ' The first failed download ends the method, skipping the remaining files and the
                ' set-version call.
                If Not DownloadFileFromHTTP(f.sFrom, f.sTo, f.lSize) Then Return False
                If f.iExecute = 1 Then
                    UpdateStatusText("Datei >" & f.sTo & "< wird jetzt ausgeführt!")
                    ' The extension check ignores case: .cab files go to InstallCABFile, and all
                    ' other files go to RunProgram with True.
                    If f.sTo.ToUpper.EndsWith(".CAB") Then
                        InstallCABFile(f.sTo, True)
                    Else
                        RunProgram(f.sTo, True)
                    End If

                End If
            Next
            ' 5. calls set version script (DKLOADER_SET_VERSION)
            saParams(0) = ServerVersion
            saParams(1) = DeviceMAC
            ' This call is reached only after every listed file downloaded; its result is stored
            ' but not examined.
            If bSecured Then
                sScriptResult = SecureScripter.ExecuteScriptRaw("DKLOADER_SET_VERSION", "||" & saParams(0) & "|" & saParams(1), True)
            Else
                sScriptResult = Scripter.ExecuteScriptRaw("DKLOADER_SET_VERSION", "||" & saParams(0) & "|" & saParams(1), True)
            End If
            UpdateStatusText("Versionsabgleich erfolgreich abgeschlossen. Bitte noch ein wenig Geduld...")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fetches sFrom with a GET request and writes it to sTo in chunks of 1025 bytes, since VB
    ''' array bounds are inclusive. An existing target is first reset to Normal attributes so that a
    ''' read-only file can still be deleted.
    ''' </summary>
    Friend Function DownloadFileFromHTTP(ByVal sFrom As String, ByVal sTo As String, ByVal lSize As Long) As Boolean
        Dim bytes(1024) As Byte
        Dim len As Integer
        Dim outstream As System.IO.Stream
        Dim lCurLen As Long = 0

        Dim request As System.Net.WebRequest
        Dim response As System.Net.WebResponse
        Dim instream As System.IO.Stream

        If System.IO.File.Exists(sTo) Then
            UpdateStatusText("Lösche Datei: >" & sTo & "< am MDE Geraet")
            Dim fInfo As New System.IO.FileInfo(sTo)
            fInfo.Attributes = IO.FileAttributes.Normal
            System.IO.File.Delete(sTo)
        End If
        Try
            request = System.Net.WebRequest.Create(sFrom)
            request.Method = "GET" ' or "HEAD"
            response = request.GetResponse()
            instream = response.GetResponseStream()

            ' Prepare the File to save to
            outstream = System.IO.File.Create(sTo)
            Do
                len = instream.Read(bytes, 0, bytes.Length)
                If len > 0 Then
                    ' Write Data to file
                    outstream.Write(bytes, 0, len)
                    lCurLen += len
                    ' The percentage is capped at 100; 1500 of 3000 bytes gives 50, and a size of
                    ' 0 or less shows no progress.
                    If lSize > 0 Then UpdateStatus(CInt(Math.Min(lCurLen, lSize) / lSize * 100))
                    UpdateStatusText("Lade Datei: >" & sTo & "< Dieser Vorgang kann einige Minuten dauern, bitte um Geduld.")
                End If
            Loop While len > 0
            UpdateStatusText("Datei >" & sTo & "< erfolgreich geladen!")
            outstream.Close()
            instream.Close()
            response.Close()
            Return True
        Catch eex As Exception
            ' Closes whichever streams were opened, requests exit and returns False.
            DialogBox.Show("Datendownload nicht möglich: " & eex.Message, DialogBox.Styles.Information, "Error", 0, Nothing)
            If outstream IsNot Nothing Then
                outstream.Close()
            End If
            If instream IsNot Nothing Then
                instream.Close()
            End If
            If response IsNot Nothing Then
                response.Close()
            End If
            Application.Exit()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Value must fall within the progress bar's range; Update repaints at once because the
    ''' download loop holds the UI thread.
    ''' </summary>
    Private Sub UpdateStatus(ByVal Value As Integer)
        pbStatus.Value = Value
        pbStatus.Update()
    End Sub
    ''' <summary>
    ''' Update repaints the label at once, so each status shows during long synchronous steps.
    ''' </summary>
    Private Sub UpdateStatusText(ByVal Value As String)
        lblStatus.Text = Value
        lblStatus.Update()

    End Sub

    Private Sub frmLoader_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The form is shown and painted before any work starts; with AutoLogin "1" the production
        ' path runs without user input, otherwise both buttons are made visible.
        Me.Show()
        Me.Refresh()
        If AutoLogin = "1" Then
            btnProdML_Click(Nothing, Nothing)
        Else
            btnProdML.Visible = True
            btnTestML.Visible = True
        End If
    End Sub

    Private Sub lblInfo_ParentChanged(sender As Object, e As EventArgs) Handles lblInfo.ParentChanged

    End Sub
End Class
