Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Runs the tests' windows on one UI thread, and finds the open dialogs of
''' DalleTro.Windows.Forms.DialogBox and presses their buttons.
''' </summary>
Friend Module Dialogs
    Private ReadOnly Work As New BlockingCollection(Of Action)

    Sub New()
        StartUiThread()
    End Sub

    ''' <summary>Starts a UI thread; one left behind in a message loop never takes work again.</summary>
    Friend Sub StartUiThread()
        Dim t As New Thread(Sub()
                                For Each Action As Action In Work.GetConsumingEnumerable()
                                    Action()
                                Next
                            End Sub)
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
    End Sub

    ''' <summary>
    ''' Starts the action on the UI thread. All windows live on that one thread: Mono's Windows
    ''' Forms posts the quit message of Application.Exit to the thread that used it first.
    ''' </summary>
    Friend Function OnUiThread(ByVal Action As Action) As Task
        Dim Done As New TaskCompletionSource(Of Boolean)
        Work.Add(Sub()
                     Try
                         Action()
                         Done.SetResult(True)
                     Catch ex As Exception
                         Done.SetException(ex)
                     End Try
                 End Sub)
        Return Done.Task
    End Function

    ''' <summary>Snapshots of the open dialog windows not handled yet.</summary>
    Friend Function OpenDialogs(ByVal Handled As HashSet(Of Form)) As List(Of Form)
        Dim Found As New List(Of Form)
        Try
            For Each frm As Form In Application.OpenForms
                If frm.Name = "DialogBox" AndAlso frm.Visible AndAlso Not Handled.Contains(frm) Then Found.Add(frm)
            Next
        Catch ex As InvalidOperationException
            ' The list changed while it was read; the next poll reads it again.
        End Try
        Return Found
    End Function

    Friend Function TextOf(ByVal Dialog As Form) As String
        Return Dialog.Controls.OfType(Of Label)().Single().Text.Replace(vbCrLf, " ")
    End Function

    Friend Function ButtonsOf(ByVal Dialog As Form) As String()
        Return Dialog.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.Cast(Of Control)().Select(Function(b) b.Text).ToArray()
    End Function

    ''' <summary>Presses the button with this caption on the dialog's own thread.</summary>
    Friend Sub Press(ByVal Dialog As Form, ByVal Caption As String)
        Dim btn As Button = Dialog.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = Caption)
        Dialog.BeginInvoke(New MethodInvoker(AddressOf btn.PerformClick))
    End Sub
End Module
