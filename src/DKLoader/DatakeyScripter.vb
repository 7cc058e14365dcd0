Imports DKLoader.DatakeyWS
Imports System.Net
Imports DalleTro.Windows.Forms
Friend Class DatakeyScripter
    ''' <summary>
    ''' Proxy used for every call and also the lock object that keeps calls on one proxy from
    ''' overlapping; after any synchronous call throws, it is replaced by a fresh instance with the
    ''' same URL (see bRebuild).
    ''' </summary>
    Private WS As New DatakeyWS.Remoting
    Private MyDlg As [Delegate]

    Private AsyncScriptName As String
    ''' <summary>
    ''' Target of the asynchronous call's result; a single field, overwritten by each asynchronous
    ''' start.
    ''' </summary>
    Private Dlg As AsyncDelegate
    Private sURL As String
    Friend Delegate Sub AsyncDelegate(ByVal Result As String)
    ''' <summary>
    ''' Set when a GetData call throws; the next attempt in ExecuteScriptRaw then builds a new proxy
    ''' from sURL before calling.
    ''' </summary>
    Private bRebuild As Boolean = False
    ''' <summary>
    ''' Set by CancelAsyncExecution and cleared by each new asynchronous start; while set,
    ''' ExecuteScriptCallback drops its result instead of invoking Dlg.
    ''' </summary>
    Private AsyncCancelled As Boolean = False

    Private htScripts As New Hashtable

    ''' <summary>
    ''' Installs the certificate policy before any call is made, then points the proxy at URL; sURL
    ''' is kept so that a rebuilt proxy gets the same address.
    ''' </summary>
    Friend Sub New(ByVal URL As String)
        System.Net.ServicePointManager.CertificatePolicy = New MyPolicy 'use custom policy
        WS.Url = URL
        sURL = URL
    End Sub
    ''' <summary>
    ''' Both accessors reinstall the certificate policy, so even reading the URL resets it; the
    ''' setter changes the current proxy and the address used for later rebuilds.
    ''' </summary>
    Friend Property URL()
        Get
            System.Net.ServicePointManager.CertificatePolicy = New MyPolicy 'use custom policy; app-domain wide!
            Return sURL
        End Get
        Set(ByVal value)
            System.Net.ServicePointManager.CertificatePolicy = New MyPolicy 'use custom policy; app-domain wide!
            WS.Url = CStr(value)
            sURL = CStr(value)
        End Set
    End Property
    Friend ReadOnly Property UnderlyingWebService() As DatakeyWS.Remoting
        Get
            'Return a reference to the underlying web service proxy
            Return WS
        End Get
    End Property

    ''' <summary>
    ''' Calls a server script and returns the reply payload, or the literal "ERROR". The reply is
    ''' read as code|message|payload, and an empty code means success. When ErrorSensitive is True
    ''' the user sees a wait cursor, status-bar text and Retry/Cancel dialogs, and Retry restarts
    ''' the loop from the connection check. When it is False every failure returns "ERROR" at once
    ''' with no dialog.
    ''' </summary>
    Friend Function ExecuteScriptRaw(ByVal ScriptName As String, ByVal Arguments As String, Optional ByVal ErrorSensitive As Boolean = True) As String
        Dim ReturnString As String
        ' Restored on every exit path that runs with ErrorSensitive set.
        Dim SavedCursor As Cursor = Windows.Forms.Cursor.Current
        If ErrorSensitive Then Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Dim Success As Boolean = True
        Do
            Success = True
            ' Checked before each attempt, retries included; it reads the watcher's latest ping
            ' result, so no web call is made while the server is seen as unreachable.
            If MAIN.ServerWatcher.ServerConnected = False Then
                If ErrorSensitive Then
                    Windows.Forms.Cursor.Current = Cursors.Default
                    If DialogBox.Show(ML.GetTxt("Scripter", "ConSerErr", ""), DialogBox.BtnCombination.cmbBtnRetrCancl, Icons.ico_Warning_24, Sounds.sndWarn, ML.GetTxt("Errors", "Caption", ""), 0, Nothing) = DialogResult.Retry Then
                        Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        Success = False
                    Else
                        If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                        Return "ERROR"
                    End If
                Else
                    If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                    Return "ERROR"
                End If
            End If
            Try
                ' The rebuild is inside the Try, so a failure while creating the proxy goes
                ' through the same retry dialog.
                If bRebuild Then
                    bRebuild = False
                    WS = New Remoting
                    WS.Url = sURL
                End If
                ' Locks on the current proxy instance; because WS may have been replaced just
                ' above, the lock only serializes callers that see the same instance.
                SyncLock WS
                    If ErrorSensitive Then
                        MAIN.pText.Text(-1) = ML.GetTxt("Scripter", "Wait", "")
                        MAIN.pText.Icon(-1) = IconStorage.GetIcon(Icons.arrow3_16, 16)
                    End If
                    ReturnString = WS.GetData(ScriptName, Arguments)
                End SyncLock
            Catch EX As Exception
                If ErrorSensitive Then
                    MAIN.pText.Text(-1) = ML.GetTxt("Errors", "Caption", "")
                    MAIN.pText.Icon(3) = IconStorage.GetIcon(Icons.eks_16, 16)
                End If
                ' Any exception marks the proxy for replacement, whether or not the user then
                ' retries.
                bRebuild = True
                If ErrorSensitive Then
                    Windows.Forms.Cursor.Current = Cursors.Default
                    If DialogBox.Show(ML.GetTxt("Scripter", "KomErr", ""), DialogBox.BtnCombination.cmbBtnRetrCancl, Icons.ico_Warning_24, Sounds.sndWarn, ML.GetTxt("Errors", "Caption", ""), 0, Nothing) = DialogResult.Retry Then
                        Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        Success = False
                    Else
                        If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                        Return "ERROR"
                    End If
                Else
                    If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                    Return "ERROR"
                End If
            End Try
            ' Success is False here only after a Retry in the Catch; the checks below are then
            ' skipped and the loop repeats.
            If Success And ReturnString Is Nothing Then
                If ErrorSensitive Then
                    MAIN.pText.Text(-1) = ML.GetTxt("Errors", "Caption", "")
                    MAIN.pText.Icon(3) = IconStorage.GetIcon(Icons.eks_16, 16)
                End If
                If ErrorSensitive Then
                    Windows.Forms.Cursor.Current = Cursors.Default
                    If DialogBox.Show(ML.GetTxt("Scripter", "Err", ""), DialogBox.BtnCombination.cmbBtnRetrCancl, Icons.ico_Warning_24, Sounds.sndWarn, ML.GetTxt("Errors", "Caption", ""), 0, Nothing) = DialogResult.Retry Then
                        Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        Success = False
                    Else
                        If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                        Return "ERROR"
                    End If
                Else
                    If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                    Return "ERROR"
                End If
            End If
            Dim Parts() As String
            ' Splitting "|ok|a|b" gives {"", "ok", "a", "b"}. A reply with no "|" has fewer than
            ' two fields and is treated as malformed.
            If Success Then Parts = ReturnString.Split(CChar("|"))
            If Success Then
                If Parts.GetUpperBound(0) < 1 Then
                    If ErrorSensitive Then
                        MAIN.pText.Text(-1) = ML.GetTxt("Errors", "Caption", "")
                        MAIN.pText.Icon(3) = IconStorage.GetIcon(Icons.eks_16, 16)
                    End If
                    If ErrorSensitive Then
                        Windows.Forms.Cursor.Current = Cursors.Default
                        If DialogBox.Show(ML.GetTxt("Scripter", "Err", ""), DialogBox.BtnCombination.cmbBtnRetrCancl, Icons.ico_Warning_24, Sounds.sndWarn, ML.GetTxt("Errors", "Caption", ""), 0, Nothing) = DialogResult.Retry Then
                            Windows.Forms.Cursor.Current = Cursors.WaitCursor
                            Success = False
                        Else
                            If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                            Return "ERROR"
                        End If
                    Else
                        If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                        Return "ERROR"
                    End If
                End If
            End If
            If Success Then
                ' A non-empty first field is an error code, and Parts(1) is its message. A message
                ' of the form section^key^default is looked up through ML.GetTxt; any other
                ' message is shown as is. For any code, the status bar shows the error state when
                ' ErrorSensitive.
                If Parts(0) <> "" Then
                    If ErrorSensitive Then
                        MAIN.pText.Text(-1) = ML.GetTxt("Errors", "Caption", "")
                        MAIN.pText.Icon(3) = IconStorage.GetIcon(Icons.eks_16, 16)
                    End If
                    Select Case Parts(0)
                        ' Shown even when ErrorSensitive is False, and this branch always ends the
                        ' call with "ERROR".
                        Case "4711"
                            Windows.Forms.Cursor.Current = Cursors.Default
                            Dim SubParts() As String = Parts(1).Split(CChar("^"))
                            If SubParts.Length = 3 Then
                                DialogBox.Show(ML.GetTxt(SubParts(0), SubParts(1), SubParts(2)), DialogBox.Styles.Exclamation, ML.GetTxt("Scripter", "NotFound", ""), 0, Nothing)
                            Else
                                DialogBox.Show(Parts(1), DialogBox.Styles.Exclamation, ML.GetTxt("Scripter", "NotFound", ""), 0, Nothing)
                            End If
                            If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                            Return "ERROR"
                        ' Only warns: Success stays True, so the reply is then stripped and its
                        ' payload returned as on success.
                        Case "4713"
                            Windows.Forms.Cursor.Current = Cursors.Default
                            Dim SubParts() As String = Parts(1).Split(CChar("^"))
                            If SubParts.Length = 3 Then
                                DialogBox.Show(ML.GetTxt(SubParts(0), SubParts(1), SubParts(2)), DialogBox.Styles.Exclamation, ML.GetTxt("Scripter", "NotFound", ""), 0, Nothing)
                            Else
                                DialogBox.Show(Parts(1), DialogBox.Styles.Exclamation, ML.GetTxt("Warnings", "Caption", ""), 0, Nothing)
                            End If
                            Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        ' Other codes offer Retry/Cancel with the code itself as the caption; code
                        ' 4712 passes 1 instead of 0 as the sixth DialogBox argument. Without
                        ' ErrorSensitive they return "ERROR" silently.
                        Case Else
                            If ErrorSensitive Then
                                Dim i As Integer = 0
                                Select Case Parts(0)
                                    Case "4712"
                                        i = 1
                                End Select
                                Windows.Forms.Cursor.Current = Cursors.Default
                                Dim SubParts() As String = Parts(1).Split(CChar("^"))
                                If SubParts.Length = 3 Then
                                    If DialogBox.Show(ML.GetTxt(SubParts(0), SubParts(1), SubParts(2)), DialogBox.BtnCombination.cmbBtnRetrCancl, Icons.ico_Warning_24, Sounds.sndWarn, Parts(0), i, Nothing) = DialogResult.Retry Then
                                        Windows.Forms.Cursor.Current = Cursors.WaitCursor
                                        Success = False
                                    Else
                                        If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                                        Return "ERROR"
                                    End If
                                Else
                                    If DialogBox.Show(Parts(1), DialogBox.BtnCombination.cmbBtnRetrCancl, Icons.ico_Warning_24, Sounds.sndWarn, Parts(0), i, Nothing) = DialogResult.Retry Then
                                        Windows.Forms.Cursor.Current = Cursors.WaitCursor
                                        Success = False
                                    Else
                                        If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                                        Return "ERROR"
                                    End If
                                End If
                            Else
                                If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
                                Return "ERROR"
                            End If
                    End Select
                End If
            End If
            If Success Then
                ' Strips "code|message" and then one leading "|". For "|ok|a|b", CheckString is
                ' "|ok", leaving "|a|b" and then "a|b"; "|ok" and "|ok|" both yield "".
                Dim CheckString As String = Parts(0) & "|" & Parts(1)
                If ReturnString.StartsWith(CheckString) Then ReturnString = ReturnString.Substring(CheckString.Length)
                If ReturnString.StartsWith("|") Then
                    If ReturnString.Length = 1 Then
                        ReturnString = ""
                    Else
                        ReturnString = ReturnString.Substring(1)
                    End If
                End If
            End If
        Loop Until Success
        If ErrorSensitive Then Windows.Forms.Cursor.Current = SavedCursor
        If ErrorSensitive Then
            MAIN.pText.Text(-1) = ML.GetTxt("Scripter", "Done", "")
            MAIN.pText.Icon(3) = IconStorage.GetIcon(Icons.ok_green_asteriks2_16, 16)
        End If
        Return ReturnString
    End Function
    ''' <summary>
    ''' Format(Nothing) gives "", so the script gets an empty argument string; a non-Nothing
    ''' Argument in the next overload is sent as "|" &amp; Argument.
    ''' </summary>
    Friend Function ExecuteScript(ByVal ScriptName As String, Optional ByVal ErrorSensitive As Boolean = True) As String
        Return ExecuteScriptRaw(ScriptName, Format(Nothing), ErrorSensitive)
    End Function
    Friend Function ExecuteScript(ByVal ScriptName As String, ByVal Argument As String, Optional ByVal ErrorSensitive As Boolean = True) As String
        Return ExecuteScriptRaw(ScriptName, Format(Argument), ErrorSensitive)
    End Function
    ''' <summary>
    ''' The default separator "|" sends {"a","b"} as "|a|b", the same shape as separate fields.
    ''' </summary>
    Friend Function ExecuteScript(ByVal ScriptName As String, ByVal Arguments() As String, Optional ByVal ArgumentInSeparator As String = "|", Optional ByVal ErrorSensitive As Boolean = True) As String
        Return ExecuteScriptRaw(ScriptName, Format(Arguments, ArgumentInSeparator), ErrorSensitive)
    End Function
    ''' <summary>
    ''' Each ArrayList item must be a String array; the ArrayList Format below shows the resulting
    ''' layout.
    ''' </summary>
    Friend Function ExecuteScript(ByVal ScriptName As String, ByVal Arguments As ArrayList, Optional ByVal ArgumentInSeparator As String = "^", Optional ByVal ErrorSensitive As Boolean = True) As String
        Return ExecuteScriptRaw(ScriptName, Format(Arguments, ArgumentInSeparator), ErrorSensitive)
    End Function

    ''' <summary>
    ''' Starts a non-blocking call through BeginExecuteScript. The reply reaches ReturnTo from
    ''' ExecuteScriptCallback with no dialogs or retries. Only one target is kept in Dlg, so
    ''' starting another call before the first completes sends both results to the newer delegate.
    ''' </summary>
    Friend Sub ExecuteScript(ByVal ReturnTo As AsyncDelegate, ByVal ScriptName As String, Optional ByVal Arguments As ArrayList = Nothing, Optional ByVal ArgumentInSeparator As String = "^")
        Try
            SyncLock WS
                AsyncCancelled = False
                Dlg = ReturnTo
                Dim cb As New AsyncCallback(AddressOf ExecuteScriptCallback)
                AsyncScriptName = ScriptName
                ' The proxy goes along, so the call ends on it even when WS is rebuilt meanwhile.
                WS.BeginExecuteScript(ScriptName, Format(Arguments, ArgumentInSeparator), cb, WS)
            End SyncLock
        Catch EX As Exception
            ' A failure to start is shown to the user and also reported through the delegate as
            ' "ERROR".
            DialogBox.Show(EX.ToString, DialogBox.Styles.Critical, "Communication Exception", 0, Nothing)
            Dlg.Invoke("ERROR")
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only for the first cancel since the last start. The pending web call keeps
    ''' running; only the delivery of its result is suppressed.
    ''' </summary>
    Friend Function CancelAsyncExecution() As Boolean
        CancelAsyncExecution = Not AsyncCancelled
        AsyncCancelled = True
    End Function
    ''' <summary>
    ''' Parses the reply like ExecuteScriptRaw but without any UI. A thrown EndExecuteScript, a
    ''' missing reply, fewer than two fields or any non-empty code (4713 included) all yield
    ''' "ERROR".
    ''' </summary>
    Private Sub ExecuteScriptCallback(ByVal AsyncResult As IAsyncResult)
        Dim ReturnString As String
        Try
            ReturnString = CType(AsyncResult.AsyncState, Remoting).EndExecuteScript(AsyncResult)
        Catch EX As Exception
            ReturnString = Nothing
        End Try
        If ReturnString Is Nothing Then
            ReturnString = "ERROR"
            ' Each exit checks AsyncCancelled at the moment of delivery, so a cancel that arrives
            ' before completion suppresses the result.
            If Not AsyncCancelled Then Dlg.Invoke(ReturnString)
            Exit Sub
        End If
        Dim Parts() As String = ReturnString.Split(CChar("|"))
        If Parts.GetUpperBound(0) < 1 Then
            ReturnString = "ERROR"
            If Not AsyncCancelled Then Dlg.Invoke(ReturnString)
            Exit Sub
        End If
        If Parts(0) <> "" Then
            ReturnString = "ERROR"
            If Not AsyncCancelled Then Dlg.Invoke(ReturnString)
            Exit Sub
        End If
        ' Parts(0) and Parts(1) come from splitting ReturnString, so their joined text is a prefix
        ' of it; "|ok|a" becomes "|a" and then "a".
        ReturnString = ReturnString.Substring((Parts(0) & "|" & Parts(1)).Length)
        If ReturnString.StartsWith("|") Then
            If ReturnString.Length = 1 Then
                ReturnString = ""
            Else
                ReturnString = ReturnString.Substring(1)
            End If
        End If
        If Not AsyncCancelled Then Dlg.Invoke(ReturnString)
    End Sub

    ''' <summary>
    ''' Nothing gives ""; any other string, even "", is prefixed with one "|", so "" gives "|".
    ''' </summary>
    Private Function Format(ByVal Arguments As String) As String
        Dim sb As New System.Text.StringBuilder
        With sb
            .Remove(0, sb.Length)
            If Arguments IsNot Nothing Then
                .Append("|")
                .Append(Arguments)
            End If
            Return .ToString
        End With
    End Function
    ''' <summary>
    ''' Joins the items with ArgumentInSeparator behind a single leading "|"; an empty array gives
    ''' "|", and Nothing gives "".
    ''' </summary>
    Private Function Format(ByVal Arguments() As String, ByVal ArgumentInSeparator As String) As String
        Dim sb As New System.Text.StringBuilder
        With sb
            .Remove(0, sb.Length)
            If Arguments IsNot Nothing Then
                .Append("|")
                Dim FirstElement As Boolean = True
                Dim s As String
                For Each s In Arguments
                    If Not FirstElement Then .Append(ArgumentInSeparator)
                    .Append(s)
                    FirstElement = False
                Next s
            End If
            Return .ToString
        End With
    End Function
    ''' <summary>
    ''' For Each casts each item to a String array. Each non-Nothing item adds "|" followed by its
    ''' strings joined with ArgumentInSeparator. With "^", items {"a","b"} and {"c"} give "|a^b|c".
    ''' Nothing items are skipped, and a Nothing or empty list gives "".
    ''' </summary>
    Private Function Format(ByVal Arguments As ArrayList, ByVal ArgumentInSeparator As String) As String
        Dim sb As New System.Text.StringBuilder
        With sb
            .Remove(0, sb.Length)
            If Arguments IsNot Nothing Then
                If Arguments.Count > 0 Then
                    Dim s() As String
                    For Each s In Arguments
                        If s IsNot Nothing Then
                            .Append("|")
                            Dim FirstElement As Boolean = True
                            Dim s2 As String
                            For Each s2 In s
                                If Not FirstElement Then .Append(ArgumentInSeparator)
                                .Append(s2)
                                FirstElement = False
                            Next s2
                        End If
                    Next s
                End If
            End If
            Return .ToString
        End With
    End Function

End Class
