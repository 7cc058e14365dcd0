Imports DalleTro.Windows.Forms

Friend Class SDatakeyScripter

    ''' <summary>
    ''' Signature of the callback that receives the stripped result, or "ERROR", of an asynchronous
    ''' script call.
    ''' </summary>
    Friend Delegate Sub AsyncDelegate(ByVal Result As String)

    ''' <summary>
    ''' The proxy is replaced after a synchronous call throws, and both the synchronous and the
    ''' asynchronous calls lock on it, so the lock is always taken on whichever instance is current
    ''' at that moment.
    ''' </summary>
    Dim WS As New DatakeySWS.Remoting
    Dim MyDlg As [Delegate]
    Dim AsyncScriptName As String
    ''' <summary>
    ''' Only one delegate is held: each asynchronous call replaces it, and the callback invokes
    ''' whichever delegate was set last.
    ''' </summary>
    Dim Dlg As AsyncDelegate
    Dim sURL As String
    ''' <summary>
    ''' Set when a synchronous call throws, so that the next synchronous call first builds a fresh
    ''' proxy from sURL.
    ''' </summary>
    Dim bRebuild As Boolean = False
    Dim sHashCode As String = "" 'Dieser Hash-Code wird an den Webdienst übergeben und durch ihn API-seitig verifiziert. Das einzige, was hier gecheckt wird, ist die Verfügbarkeit der Hash-Code-Datei.
    ''' <summary>
    ''' When True, the callback still ends the call but does not invoke the delegate.
    ''' </summary>
    Dim AsyncCancelled As Boolean = False

    Dim htScripts As New Hashtable

    ''' <summary>
    ''' The certificate hash is computed once here, so later changes to the file are not picked up
    ''' by this instance.
    ''' </summary>
    Friend Sub New(ByVal URL As String)

        'Für Webdienste erlauben, selbstsigniertes Zertifikat zu akzeptieren
        System.Net.ServicePointManager.CertificatePolicy = New MyPolicy

        WS.Url = URL
        ' The address is kept apart from the proxy so that a proxy rebuilt after a failure gets
        ' the same address.
        sURL = URL
        sHashCode = LoadHashCode()
    End Sub

    ''' <summary>
    ''' Setting the URL changes the current proxy and the stored address together, and both the
    ''' getter and the setter reinstall the certificate policy.
    ''' </summary>
    Friend Property URL()
        Get
            'Für Webdienste erlauben, selbstsigniertes Zertifikat zu akzeptieren
            System.Net.ServicePointManager.CertificatePolicy = New MyPolicy

            Return sURL
        End Get
        Set(ByVal Value)
            'Für Webdienste erlauben, selbstsigniertes Zertifikat zu akzeptieren
            System.Net.ServicePointManager.CertificatePolicy = New MyPolicy

            WS.Url = Value
            sURL = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the proxy current at the time of the call, and a failed synchronous call replaces
    ''' it, so a reference held from here may no longer be the one in use.
    ''' </summary>
    Friend ReadOnly Property UnderlyingWebService() As DatakeySWS.Remoting
        Get
            Return WS
        End Get
    End Property

    ''' <summary>
    ''' Returns the MD5 of the certificate file's contents, or an empty string when the file is
    ''' absent.
    ''' </summary>
    Private Function LoadHashCode() As String
        If IO.File.Exists(MAIN.CertFile) Then
            Return DKLoader.MAIN.MD5CalcFile(MAIN.CertFile)
        Else
            Return ""
        End If
    End Function

    '-----------------------------------------------------------------------------------------------------------------------

    'Wrapper-Funktion für Aufruf des Sync. Skripts mit Error-Reporting MIT Retry-Möglichkeit
    Friend Function ExecuteScriptRaw(ByVal ScriptName As String, ByVal Arguments As String, Optional ByVal ErrorSensitive As Boolean = True) As String
        ' The cursor is saved so every exit can restore it. With ErrorSensitive False, failures
        ' return "ERROR" without asking, though codes 4711 and 4713 still show their message.
        Dim CursorBefore As System.Windows.Forms.Cursor = Windows.Forms.Cursor.Current
        If ErrorSensitive Then Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Dim ResultDataRaw As String
        Dim exResultDataRaw() As String
        Dim exObj() As String
        Dim bContinue As Boolean = True
        ' Each pass makes one call. A pass that ends with bContinue False is a retry the user
        ' chose with Yes, any other failure returns "ERROR", and success leaves the loop with the
        ' stripped result.
        Do
            bContinue = True
            ' With no server connection, no call is made, and the user may retry with Yes or the
            ' method returns "ERROR".
            If Not MAIN.ServerWatcher.ServerConnected Then
                If ErrorSensitive Then
                    Windows.Forms.Cursor.Current = Cursors.Default
                    If DialogBox.Show(ML.GetTxt("Scripter", "ConSerErr", ""), DialogBox.BtnCombination.YesNo Or DialogBox.BtnCombination.Help, Icons.KomError, Sounds.Question, ML.GetTxt("Errors", "Caption", ""), 0, Nothing) = Windows.Forms.DialogResult.Yes Then
                        Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        bContinue = False
                    Else
                        If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                        Return "ERROR"
                    End If
                Else
                    If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                    Return "ERROR"
                End If
            End If
            Try

                ' The new proxy is created outside the lock, and the lock below is then taken on
                ' the new object.
                If bRebuild Then
                    bRebuild = False
                    WS = New DatakeySWS.Remoting
                    WS.Url = sURL
                End If
                SyncLock WS
                    If ErrorSensitive Then
                        ' The status text and icon are touched only in error-sensitive calls, and
                        ' each failure branch below sets the error text the same way.
                        MAIN.pText.Text(-1) = ML.GetTxt("Scripter", "Wait", "")
                        MAIN.pText.Icon(-1) = IconStorage.GetIcon(Icons.Communication, 16)
                    End If
                    'Ergebnis (rohes Primärdato) = Webdienst.ScriptAbfragen
                    ResultDataRaw = WS.ExecuteScript(sHashCode, ScriptName, Arguments)
                End SyncLock
            Catch ex As Exception
                If ErrorSensitive Then
                    MAIN.pText.Text(-1) = ML.GetTxt("Errors", "Caption", "")
                    MAIN.pText.Icon(3) = IconStorage.GetIcon(Icons.Error, 16)
                End If
                bRebuild = True 'Nächste Anforderung ist neu mit Re-Creating des WebService-Verbindungsgegenstands zu beginnen.
                If ErrorSensitive Then
                    Windows.Forms.Cursor.Current = Cursors.Default
                    If DialogBox.Show(ML.GetTxt("Scripter", "KomErr", ""), DialogBox.BtnCombination.YesNo Or DialogBox.BtnCombination.Help, Icons.KomError, Sounds.Question, ML.GetTxt("Errors", "Caption", ""), 0, Nothing) = Windows.Forms.DialogResult.Yes Then
                        Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        bContinue = False
                    Else
                        If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                        Return "ERROR"
                    End If
                Else
                    If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                    Return "ERROR"
                End If
            End Try
            ' A Nothing reply counts as a server error. bContinue is False here only after a retry
            ' was chosen above, in which case every check below is skipped and the loop repeats.
            If bContinue _
                And ResultDataRaw Is Nothing Then
                '"Fehler auf dem Server der die Transaktion abwickeln sollte. Bitte versuchen Sie es später noch einmal."
                If ErrorSensitive Then
                    MAIN.pText.Text(-1) = ML.GetTxt("Errors", "Caption", "")
                    MAIN.pText.Icon(3) = IconStorage.GetIcon(Icons.Error, 16)
                End If

                If ErrorSensitive Then
                    Windows.Forms.Cursor.Current = Cursors.Default
                    If DialogBox.Show(ML.GetTxt("Scripter", "Err", ""), DialogBox.BtnCombination.YesNo Or DialogBox.BtnCombination.Help, Icons.KomError, Sounds.Question, ML.GetTxt("Errors", "Caption", ""), 0, Nothing) = Windows.Forms.DialogResult.Yes Then
                        Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        bContinue = False
                    Else
                        If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                        Return "ERROR"
                    End If
                Else
                    If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                    Return "ERROR"
                End If
            End If
            'Werkzeug Nr. 1: Zeichen zum Zerlegen von Strings in einzelnen Objekte.
            If bContinue Then
                ' Field 0 of the reply is an error code, empty on success, and field 1 follows it
                ' before the payload. A reply without any "|" has fewer than two fields and is
                ' treated as a server error.
                exResultDataRaw = ResultDataRaw.Split("|")
                If exResultDataRaw.GetUpperBound(0) < 1 Then
                    'Seit 19.4.2006 statt MsgBox Fehleranzeige am Interface:
                    If ErrorSensitive Then
                        MAIN.pText.Text(-1) = ML.GetTxt("Errors", "Caption", "")
                        MAIN.pText.Icon(3) = IconStorage.GetIcon(Icons.Error, 16)
                    End If

                    If ErrorSensitive Then
                        Windows.Forms.Cursor.Current = Cursors.Default
                        If DialogBox.Show(ML.GetTxt("Scripter", "Err", ""), DialogBox.BtnCombination.YesNo Or DialogBox.BtnCombination.Help, Icons.KomError, Sounds.Question, ML.GetTxt("Errors", "Caption", ""), 0, Nothing) = Windows.Forms.DialogResult.Yes Then
                            Windows.Forms.Cursor.Current = Cursors.WaitCursor
                            bContinue = False
                        Else
                            If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                            Return "ERROR"
                        End If
                    Else
                        If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                        Return "ERROR"
                    End If
                End If
            End If

            If bContinue Then
                ' A non-empty first field is an error code: 4711 ends with "ERROR", 4713 is only
                ' shown, and any other code lets the user retry.
                If Not exResultDataRaw(0) = "" Then
                    'Fehler!
                    If ErrorSensitive Then
                        MAIN.pText.Text(-1) = ML.GetTxt("Errors", "Caption", "")
                        MAIN.pText.Icon(3) = IconStorage.GetIcon(Icons.Error, 16)
                    End If
                    Select Case exResultDataRaw(0)
                        ' Code 4711 shows its message even when ErrorSensitive is False, and
                        ' always returns "ERROR".
                        Case "4711"
                            Windows.Forms.Cursor.Current = Cursors.Default
                            ' If field 1 splits into exactly three parts on "^", they are the
                            ' section, key and default text for ML.GetTxt. For example,
                            ' "Errors^NoData^No data" shows the text of NoData in Errors, or "No
                            ' data" if that key is missing. Otherwise field 1 is shown as it is.
                            exObj = exResultDataRaw(1).Split("^")
                            If exObj.Length = 3 Then
                                'Fehler kann gefixt werden
                                DialogBox.Show(ML.GetTxt(exObj(0), exObj(1), exObj(2)), DialogBox.Styles.OK, ML.GetTxt("Scripter", "NotFound", ""), 0, Nothing)
                            Else
                                'Fehler kann nicht gefixt werden
                                DialogBox.Show(exResultDataRaw(1), DialogBox.Styles.OK, ML.GetTxt("Scripter", "NotFound", ""), 0, Nothing)
                            End If
                            If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                            Return "ERROR"
                        ' Code 4713 is only a notice: after its message the cursor goes back to
                        ' waiting and bContinue stays True, so the payload is stripped and
                        ' returned as on success.
                        Case "4713"
                            Windows.Forms.Cursor.Current = Cursors.Default
                            exObj = exResultDataRaw(1).Split("^")
                            If exObj.Length = 3 Then
                                'Fehler kann gefixt werden
                                DialogBox.Show(ML.GetTxt(exObj(0), exObj(1), exObj(2)), DialogBox.Styles.OK, ML.GetTxt("Scripter", "NotFound", ""), 0, Nothing)
                            Else
                                'Fehler kann nicht gefixt werden
                                DialogBox.Show(exResultDataRaw(1), DialogBox.Styles.OK, ML.GetTxt("Warnings", "Caption", ""), 0, Nothing)
                            End If
                            Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        Case Else
                            ' Any other code returns "ERROR" at once without a dialog when
                            ' ErrorSensitive is False.
                            If ErrorSensitive Then
                                Dim fHELPFRIENDLY As Integer = 0

                                ' The flag is passed as the DefaultButton index. For 4712 it is 1,
                                ' so with the buttons Yes and No, Enter presses No, while other
                                ' codes use 0 (Yes). The code itself becomes the caption.
                                If exResultDataRaw(0) = "4712" Then fHELPFRIENDLY = 1

                                Windows.Forms.Cursor.Current = Cursors.Default
                                exObj = exResultDataRaw(1).Split("^")
                                If exObj.Length = 3 Then
                                    'Fehler kann gefixt werden
                                    If DialogBox.Show(ML.GetTxt(exObj(0), exObj(1), exObj(2)), DialogBox.BtnCombination.YesNo Or DialogBox.BtnCombination.Help, Icons.KomError, Sounds.Question, exResultDataRaw(0), fHELPFRIENDLY, Nothing) = Windows.Forms.DialogResult.Yes Then
                                        Windows.Forms.Cursor.Current = Cursors.WaitCursor
                                        bContinue = False
                                    Else
                                        If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                                        Return "ERROR"
                                    End If
                                Else
                                    'Fehler kann nicht gefixt werden
                                    If DialogBox.Show(exResultDataRaw(1), DialogBox.BtnCombination.YesNo Or DialogBox.BtnCombination.Help, Icons.KomError, Sounds.Question, exResultDataRaw(0), fHELPFRIENDLY, Nothing) = Windows.Forms.DialogResult.Yes Then
                                        Windows.Forms.Cursor.Current = Cursors.WaitCursor
                                        bContinue = False
                                    Else
                                        If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                                        Return "ERROR"
                                    End If
                                End If
                            Else
                                If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
                                Return "ERROR"
                            End If
                    End Select
                End If
            End If
            If bContinue Then
                ' Worked example: "|x|a|b" splits into "", "x", "a" and "b", so stFormat is "|x".
                ' Removing it leaves "|a|b", and dropping the leading "|" gives "a|b". A reply of
                ' "|x|" leaves "|", which becomes "".
                Dim stFormat As String = exResultDataRaw(0) & "|" & exResultDataRaw(1)
                '...und künstlich den Fehlerteil aus der Verarbeitung eliminieren, sofern das Request-OK auftritt:
                If ResultDataRaw.StartsWith(stFormat) Then
                    ResultDataRaw = ResultDataRaw.Substring(stFormat.Length)
                End If
                If ResultDataRaw.StartsWith("|") Then
                    If ResultDataRaw.Length = 1 Then
                        ResultDataRaw = ""
                    Else
                        ResultDataRaw = ResultDataRaw.Substring(1)
                    End If
                End If
                'Kein Fehler :)
            End If
        Loop Until bContinue
        ' Only the success path reaches here, so the status shows the done text and check icon.
        If ErrorSensitive Then Windows.Forms.Cursor.Current = CursorBefore
        If ErrorSensitive Then
            MAIN.pText.Text(-1) = ML.GetTxt("Scripter", "Done", "")
            MAIN.pText.Icon(3) = IconStorage.GetIcon(Icons.Check, 16)
        End If
        Return ResultDataRaw
    End Function

    ''' <summary>
    ''' Every ExecuteScript overload builds the argument string with a Format overload and passes it
    ''' to ExecuteScriptRaw. Here Format(Nothing) gives "", so only the script name carries meaning.
    ''' </summary>
    Friend Function ExecuteScript(ByVal ScriptName As String, Optional ByVal ErrorSensitive As Boolean = True) As String
        Return ExecuteScriptRaw(ScriptName, Format(Nothing), ErrorSensitive)
    End Function

    ''' <summary>
    ''' A single argument is sent as "|" followed by it, so "42" becomes "|42", and Nothing gives
    ''' "".
    ''' </summary>
    Friend Function ExecuteScript(ByVal ScriptName As String, ByVal Argument As String, Optional ByVal ErrorSensitive As Boolean = True) As String
        Return ExecuteScriptRaw(ScriptName, Format(Argument), ErrorSensitive)
    End Function

    ''' <summary>
    ''' The elements are joined with the separator after one leading "|", so {"a","b"} gives "|a|b"
    ''' with the default separator, or "|a^b" with "^".
    ''' </summary>
    Friend Function ExecuteScript(ByVal ScriptName As String, ByVal Arguments() As String, Optional ByVal ArgumentInSeparator As String = "|", Optional ByVal ErrorSensitive As Boolean = True) As String
        Return ExecuteScriptRaw(ScriptName, Format(Arguments, ArgumentInSeparator), ErrorSensitive)
    End Function

    ''' <summary>
    ''' Each list entry is a String array, and each group gets its own leading "|". For example,
    ''' {"a","b"} and {"c"} give "|a^b|c".
    ''' </summary>
    Friend Function ExecuteScript(ByVal ScriptName As String, ByVal Arguments As ArrayList, Optional ByVal ArgumentInSeparator As String = "^", Optional ByVal ErrorSensitive As Boolean = True) As String
        Return ExecuteScriptRaw(ScriptName, Format(Arguments, ArgumentInSeparator), ErrorSensitive)
    End Function

    ''' <summary>
    ''' Returns at once, and the result reaches ReturnTo through ExecuteScriptCallback. There is no
    ''' dialog, no retry and no proxy rebuild here, and the cancel flag is reset for each call.
    ''' </summary>
    Friend Sub ExecuteScript(ByVal ReturnTo As AsyncDelegate, ByVal ScriptName As String, Optional ByVal Arguments As ArrayList = Nothing, Optional ByVal ArgumentInSeparator As String = "^")
        Try
            SyncLock WS
                AsyncCancelled = False
                Dlg = ReturnTo
                Dim aCB As New AsyncCallback(AddressOf ExecuteScriptCallback)
                AsyncScriptName = ScriptName
                'Der Proxy geht mit, damit der Aufruf auf ihm endet, auch wenn WS inzwischen neu erzeugt wird.
                WS.BeginExecuteScript(sHashCode, ScriptName, Format(Arguments, ArgumentInSeparator), aCB, WS)
            End SyncLock
        Catch ex As Exception
            ' If starting the call throws, the exception text is shown and ReturnTo receives
            ' "ERROR" straight away.
            DialogBox.Show(ex.ToString, DialogBox.Styles.Error, "Communication Exception", 0, Nothing)
            Dlg.Invoke("ERROR")
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling does not stop the call; it only keeps the callback from invoking the delegate.
    ''' Returns True when this call set the flag, and False when it was already set since the last
    ''' asynchronous start.
    ''' </summary>
    Friend Function CancelAsyncExecution() As Boolean
        If Not AsyncCancelled Then
            AsyncCancelled = True
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Parses the reply as the synchronous path does, but without dialogs. A thrown exception, a
    ''' Nothing reply, a reply with no "|" or any non-empty code, 4713 included, gives "ERROR", and
    ''' anything else gives the stripped payload.
    ''' </summary>
    Private Sub ExecuteScriptCallback(ByVal AsyncResult As System.IAsyncResult)
        'Ergebnis (rohes Primärdato) = Webdienst.ScriptAbfragen
        Dim ResultDataRaw As String
        ' Any exception from ending the call is swallowed here and becomes "ERROR" below.
        Try
            ResultDataRaw = CType(AsyncResult.AsyncState, DatakeySWS.Remoting).EndExecuteScript(AsyncResult)
        Catch ex As Exception
            ResultDataRaw = Nothing
        End Try
        If ResultDataRaw Is Nothing Then
            'Fehler auf dem Server der die Transaktion abwickeln sollte. Bitte versuchen Sie es später noch einmal.
            ResultDataRaw = "ERROR"
            If Not AsyncCancelled Then Dlg.Invoke(ResultDataRaw)
        Else
            Dim exResultDataRaw() As String = ResultDataRaw.Split("|")
            'Werkzeug Nr. 1: Zeichen zum Zerlegen von Strings in einzelnen Objekte.
            If exResultDataRaw.GetUpperBound(0) < 1 Then
                ResultDataRaw = "ERROR"
                If Not AsyncCancelled Then Dlg.Invoke(ResultDataRaw)
            ElseIf Not exResultDataRaw(0) = "" Then
                'Fehler!
                ResultDataRaw = "ERROR"
                If Not AsyncCancelled Then Dlg.Invoke(ResultDataRaw)
            Else
                'Kein Fehler :)
                ResultDataRaw = ResultDataRaw.Substring((exResultDataRaw(0) & "|" & exResultDataRaw(1)).Length)
                If ResultDataRaw.StartsWith("|") Then
                    If ResultDataRaw.Length = 1 Then
                        ResultDataRaw = ""
                    Else
                        ResultDataRaw = ResultDataRaw.Substring(1)
                    End If
                End If
                If Not AsyncCancelled Then Dlg.Invoke(ResultDataRaw)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only Nothing gives "", and any other value, even "", gets a leading "|".
    ''' </summary>
    Private Function Format(ByVal Arguments As String) As String
        Dim sb As New Text.StringBuilder
        With sb
            .Remove(0, sb.Length)
            If Not Arguments Is Nothing Then
                .Append("|")
                .Append(Arguments)
            End If
            Return .ToString
        End With
    End Function

    ''' <summary>
    ''' The leading "|" is written even for an empty array, which gives just "|". A Nothing element
    ''' adds nothing but still gets a separator, so {"a", Nothing} gives "|a|".
    ''' </summary>
    Private Function Format(ByVal Arguments() As String, ByVal ArgumentInSeparator As String) As String
        Dim sb As New Text.StringBuilder
        With sb
            .Remove(0, sb.Length)
            If Not Arguments Is Nothing Then
                .Append("|")

                Dim bFirst As Boolean = True
                Dim sThis As String
                For Each sThis In Arguments

                    If Not bFirst Then .Append(ArgumentInSeparator)
                    .Append(sThis)

                    bFirst = False
                Next
            End If
            Return .ToString
        End With
    End Function

    ''' <summary>
    ''' A Nothing or empty list gives "". A Nothing group is skipped, an empty group adds a lone
    ''' "|", and an entry that is not a String array throws in the For Each.
    ''' </summary>
    Private Function Format(ByVal Arguments As ArrayList, ByVal ArgumentInSeparator As String) As String
        Dim sb As New Text.StringBuilder
        With sb
            .Remove(0, sb.Length)
            If Not Arguments Is Nothing Then
                If Arguments.Count > 0 Then

                    For Each saArgumentGroup As String() In Arguments
                        If Not saArgumentGroup Is Nothing Then
                            .Append("|")

                            Dim bFirst As Boolean = True
                            Dim sThis As String
                            For Each sThis In saArgumentGroup
                                If Not bFirst Then .Append(ArgumentInSeparator)
                                .Append(sThis)

                                bFirst = False
                            Next
                        End If
                    Next

                End If
            End If
            Return .ToString
        End With
    End Function

End Class
