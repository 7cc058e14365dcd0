' Fits text into a pixel width measured with a caller-supplied Graphics and Font, either wrapping
' it into CRLF-separated lines or cutting it short. Each LF-separated paragraph that fits is kept
' whole; otherwise it is split into words or single characters, and lines are built up token by
' token. Each measurement leaves room for the optional Appendix, which is written at each break or
' cut.
Imports System.Drawing
Imports System.Text.RegularExpressions

Public Class GraphicsCalculator

    ''' <summary>
    ''' Calls the main overload with no Appendix, which it then treats as an empty string.
    ''' </summary>
    Public Shared Function GetTextToLength(ByVal Text As String, ByVal MaxWidth As Integer, ByRef Graphics As Graphics, ByRef Font As Font, ByVal KeepWholeWords As Boolean, ByVal Cut As Boolean) As String
        Return GetTextToLength(Text, MaxWidth, Graphics, Font, KeepWholeWords, Cut, Nothing)
    End Function

    Public Shared Function GetTextToLength(ByVal Text As String, ByVal MaxWidth As Integer, ByRef Graphics As Graphics, ByRef Font As Font, ByVal KeepWholeWords As Boolean, ByVal Cut As Boolean, ByVal Appendix As String) As String
        If MaxWidth <= 0 Then
            Throw New ArgumentOutOfRangeException("MaxWidth", "MaxWidth must be a positive numebr")
        End If
        If Text Is Nothing OrElse Text.Length = 0 Then
            Return ""
        End If
        If Appendix Is Nothing Then
            Appendix = ""
        End If
        Dim ResultText As String = ""
        Dim NewStringNeeded As Boolean = True
        Dim LastLineVoid As Boolean = True
        Dim SplitExpression As Regex
        ' With whole words, tokens are runs of non-blank characters, and blanks between them come
        ' back as single spaces; otherwise every character is its own token.
        If KeepWholeWords Then
            SplitExpression = New Regex("\S*\S")
        Else
            SplitExpression = New Regex(".")
        End If
        Dim SB As New System.Text.StringBuilder
        Dim ParagraphText As String
        For Each ParagraphText In Text.Split(ControlChars.Lf)
            ' Removing CR lets CRLF and LF input split into the same paragraphs; output lines are
            ' always joined with CRLF.
            ParagraphText = ParagraphText.Replace(ControlChars.Cr, "")
            If KeepWholeWords Then ParagraphText = ParagraphText.Trim
            If Graphics.MeasureString(ParagraphText, Font).Width <= MaxWidth Then
                ' LastLineVoid stops a CRLF from being written before the first paragraph.
                If Not LastLineVoid Then ResultText &= ControlChars.CrLf
                LastLineVoid = False
                ResultText &= ParagraphText
            Else
                SB.Remove(0, SB.Length)
                NewStringNeeded = True
                Dim FoundWordColl As MatchCollection = SplitExpression.Matches(ParagraphText)
                Dim CurrWordCounter As Integer = 0
                Do While True
                    If FoundWordColl.Count = 0 Then
                        If Not LastLineVoid Then ResultText &= ControlChars.CrLf
                        LastLineVoid = False
                        ResultText &= SB.ToString
                        Exit Do
                    End If
                    If CurrWordCounter = FoundWordColl.Count Then
                        If Not LastLineVoid Then ResultText &= ControlChars.CrLf
                        LastLineVoid = False
                        ResultText &= SB.ToString
                        Exit Do
                    End If
                    Dim AddBlank As String = ""
                    If KeepWholeWords AndAlso Not NewStringNeeded Then AddBlank = " "
                    ' The Appendix is counted here, so every line keeps room for it. SB may
                    ' already hold earlier lines ended by CRLF, but those already fit, so
                    ' MeasureString's widest-line width tests only the current line. For example,
                    ' if "one two" fits but "one two three" plus Appendix does not, "three" starts
                    ' the next line.
                    If Graphics.MeasureString(SB.ToString & AddBlank & FoundWordColl(CurrWordCounter).Value & Appendix, Font).Width < MaxWidth Then
                        SB.Append(AddBlank & FoundWordColl(CurrWordCounter).Value)
                        CurrWordCounter += 1
                        NewStringNeeded = False
                    ElseIf KeepWholeWords AndAlso NewStringNeeded Then
                        ' A word too wide even alone is split into characters by a recursive call,
                        ' so with Cut false the result may hold CRLF breaks of its own.
                        SB.Append(GetTextToLength(FoundWordColl(CurrWordCounter).Value, MaxWidth, Graphics, Font, False, Cut, Appendix))
                        CurrWordCounter += 1
                        NewStringNeeded = False
                    ElseIf NewStringNeeded AndAlso Not Cut Then
                        ' A character wider than the whole line still takes a line of its own.
                        SB.Append(FoundWordColl(CurrWordCounter).Value)
                        CurrWordCounter += 1
                        NewStringNeeded = False
                    Else
                        ' Cut ends only this paragraph and drops its unplaced tokens; later
                        ' paragraphs are still processed.
                        If Cut Then
                            If Not LastLineVoid Then ResultText &= ControlChars.CrLf
                            LastLineVoid = False
                            ResultText &= SB.ToString & Appendix
                            Exit Do
                        Else
                            SB.Append(Appendix)
                            SB.Append(ControlChars.CrLf)
                            NewStringNeeded = True
                        End If
                    End If
                Loop

            End If
        Next
        SB = Nothing

        Return ResultText
    End Function

End Class
