Imports System.Media

Namespace Windows.Forms

    Public Enum Sounds
        sndWarn
        Question
    End Enum

    ''' <summary>
    ''' A modal message window with a caption, an icon, the text (long text wrapped) and a row of
    ''' buttons; Show returns the <see cref="DialogResult"/> of the button pressed.
    ''' </summary>
    Public NotInheritable Class DialogBox

        Public Enum Styles
            Information
            [Error]
            Exclamation
            Critical
            OK
        End Enum

        ''' <summary>Button rows, combined with Or; Help adds the window's help button.</summary>
        <Flags()> Public Enum BtnCombination
            cmbBtnRetrCancl = 1
            YesNo = 2
            Help = 4
        End Enum

        Private Const BoxWidth As Integer = 240
        Private Shared bFullScreen As Boolean = False
        Private Shared htCaptions As New Dictionary(Of DialogResult, String) From {
            {DialogResult.OK, "OK"}, {DialogResult.Cancel, "Cancel"}, {DialogResult.Abort, "Abort"},
            {DialogResult.Retry, "Retry"}, {DialogResult.Ignore, "Ignore"},
            {DialogResult.Yes, "Yes"}, {DialogResult.No, "No"}}

        Private Sub New()
        End Sub

        ''' <summary>When True, the dialog fills the screen.</summary>
        Public Shared Property FullScreen() As Boolean
            Get
                Return bFullScreen
            End Get
            Set(ByVal Value As Boolean)
                bFullScreen = Value
            End Set
        End Property

        ''' <summary>Sets the captions of the dialog's buttons.</summary>
        Public Shared Sub ChangeButtonsText(ByVal OK As String, ByVal Cancel As String, ByVal Abort As String, ByVal Retry As String, ByVal Ignore As String, ByVal Yes As String, ByVal No As String)
            htCaptions(DialogResult.OK) = OK
            htCaptions(DialogResult.Cancel) = Cancel
            htCaptions(DialogResult.Abort) = Abort
            htCaptions(DialogResult.Retry) = Retry
            htCaptions(DialogResult.Ignore) = Ignore
            htCaptions(DialogResult.Yes) = Yes
            htCaptions(DialogResult.No) = No
        End Sub

        Public Shared Function Show(ByVal Text As String, ByVal Style As Styles) As DialogResult
            Return Show(Text, Style, "", 0, Nothing)
        End Function

        ''' <summary>Shows the text with the style's icon and an OK button.</summary>
        ''' <param name="DefaultButton">Index of the button that Enter presses</param>
        ''' <param name="Owner">The owner window (an IWin32Window), or Nothing</param>
        Public Shared Function Show(ByVal Text As String, ByVal Style As Styles, ByVal Caption As String, ByVal DefaultButton As Integer, ByVal Owner As Object) As DialogResult
            Dim icoStyle As Icon
            Select Case Style
                Case Styles.Error, Styles.Critical
                    icoStyle = SystemIcons.Error
                Case Styles.Exclamation
                    icoStyle = SystemIcons.Exclamation
                Case Else
                    icoStyle = SystemIcons.Information
            End Select
            Return ShowBox(Text, Caption, icoStyle, New DialogResult() {DialogResult.OK}, False, DefaultButton, Owner)
        End Function

        ''' <summary>Shows the text with the given buttons and icon, and plays the sound.</summary>
        ''' <param name="DefaultButton">Index of the button that Enter presses</param>
        ''' <param name="Owner">The owner window (an IWin32Window), or Nothing</param>
        Public Shared Function Show(ByVal Text As String, ByVal Buttons As BtnCombination, ByVal Icon As Icons, ByVal Sound As Sounds, ByVal Caption As String, ByVal DefaultButton As Integer, ByVal Owner As Object) As DialogResult
            Dim alButtons As New List(Of DialogResult)
            If (Buttons And BtnCombination.cmbBtnRetrCancl) <> 0 Then alButtons.AddRange(New DialogResult() {DialogResult.Retry, DialogResult.Cancel})
            If (Buttons And BtnCombination.YesNo) <> 0 Then alButtons.AddRange(New DialogResult() {DialogResult.Yes, DialogResult.No})
            If Sound = Sounds.Question Then
                SystemSounds.Question.Play()
            Else
                SystemSounds.Exclamation.Play()
            End If
            Return ShowBox(Text, Caption, IconStorage.GetIcon(Icon, 32), alButtons.ToArray, (Buttons And BtnCombination.Help) <> 0, DefaultButton, Owner)
        End Function

        Private Shared Function ShowBox(ByVal Text As String, ByVal Caption As String, ByVal BoxIcon As Icon, ByVal Buttons() As DialogResult, ByVal Help As Boolean, ByVal DefaultButton As Integer, ByVal Owner As Object) As DialogResult
            Using frm As New Form
                frm.Name = "DialogBox"
                frm.Text = Caption
                frm.FormBorderStyle = FormBorderStyle.FixedDialog
                frm.MinimizeBox = False
                frm.MaximizeBox = False
                frm.HelpButton = Help
                frm.ShowInTaskbar = False
                frm.StartPosition = FormStartPosition.CenterScreen

                Dim picIcon As New PictureBox
                picIcon.Image = BoxIcon.ToBitmap
                picIcon.SetBounds(8, 8, 32, 32)

                ' The text is wrapped by whole words at the box's width.
                Dim lblText As New Label
                Using g As Graphics = lblText.CreateGraphics
                    lblText.Text = DalleTro.Drawing.GraphicsCalculator.GetTextToLength(Text, BoxWidth - 56, g, lblText.Font, True, False)
                End Using
                lblText.AutoSize = True
                lblText.Location = New Point(48, 8)

                Dim pnlButtons As New FlowLayoutPanel
                pnlButtons.Dock = DockStyle.Bottom
                pnlButtons.Height = 36
                For i As Integer = 0 To Buttons.Length - 1
                    Dim btn As New Button
                    btn.Name = "btn" & Buttons(i).ToString
                    btn.Text = htCaptions(Buttons(i))
                    btn.DialogResult = Buttons(i)
                    pnlButtons.Controls.Add(btn)
                    If i = DefaultButton Then frm.AcceptButton = btn
                Next

                frm.Controls.AddRange(New Control() {picIcon, lblText, pnlButtons})
                frm.ClientSize = New Size(BoxWidth, Math.Max(lblText.Bottom, picIcon.Bottom) + 8 + pnlButtons.Height)
                If bFullScreen Then frm.WindowState = FormWindowState.Maximized
                If Owner Is Nothing Then Return frm.ShowDialog()
                Return frm.ShowDialog(CType(Owner, IWin32Window))
            End Using
        End Function

    End Class

End Namespace
