Imports DalleTro.Drawing

Public Class GraphicsCalculatorTests
    ''' <summary>
    ''' The 1×1 bitmap is only there to give a Graphics to measure text with.
    ''' </summary>
    Private ReadOnly bmp As New Bitmap(1, 1)
    Private g As Graphics = Graphics.FromImage(bmp)
    Private fnt As Font = New Font(FontFamily.GenericSansSerif, 10)
    Private Const Text As String = "The quick brown fox jumps over the lazy dog"

    Private Function Width(ByVal s As String) As Single
        Return g.MeasureString(s, fnt).Width
    End Function

    <Fact>
    Public Sub WrapsByWholeWordsWithinTheWidth()
        ' With the width of three short words as the limit, the 43-character sentence must wrap
        ' onto more than two lines.
        Dim MaxWidth As Integer = CInt(Width("quick brown fox"))
        Dim Lines() As String = GraphicsCalculator.GetTextToLength(Text, MaxWidth, g, fnt, True, False).Split(New String() {vbCrLf}, StringSplitOptions.None)
        Assert.True(Lines.Length > 2)
        ' Every wrapped line must be strictly narrower than the limit, not merely equal to it.
        Assert.All(Lines, Sub(l) Assert.True(Width(l) < MaxWidth))
        ' Rejoining the lines with single spaces must give back the text, so wrapping only turns
        ' spaces into line breaks and drops no word.
        Assert.Equal(Text, String.Join(" ", Lines))
    End Sub

    <Fact>
    Public Sub CutsWithAppendixOrBreaksCharacters()
        Dim MaxWidth As Integer = CInt(Width("quick brown fox"))
        Dim sCut As String = GraphicsCalculator.GetTextToLength(Text, MaxWidth, g, fnt, True, True, "...")
        Assert.DoesNotContain(vbCrLf, sCut)
        Assert.StartsWith("The quick", sCut)
        Assert.EndsWith("...", sCut)
        Assert.True(Width(sCut) < MaxWidth)

        ' A word wider than the width is broken into characters.
        Dim sLong As String = GraphicsCalculator.GetTextToLength("Donaudampfschifffahrtsgesellschaft", CInt(Width("Donau")), g, fnt, False, False)
        ' The 34 letters must not fit in a "Donau"-wide line, so the word is split into at least
        ' four pieces, and nothing is lost.
        Assert.True(sLong.Split(New String() {vbCrLf}, StringSplitOptions.None).Length > 3)
        Assert.Equal("Donaudampfschifffahrtsgesellschaft", sLong.Replace(vbCrLf, ""))

        ' Narrower than a single character: each character still takes a line of its own.
        Dim Narrow As Task(Of String) = Task.Run(Function() GraphicsCalculator.GetTextToLength("ab cd", 1, g, fnt, True, False, "."))
        Assert.True(Narrow.Wait(10000), "GetTextToLength did not end")
        ' Each character gets its own line, and each line but the last ends with the "." appendix.
        Assert.Equal("a." & vbCrLf & "b." & vbCrLf & "c." & vbCrLf & "d", Narrow.Result)
    End Sub

    <Fact>
    Public Sub RejectsWidthAndPassesEmptyText()
        ' A zero width is rejected, while Nothing text gives an empty string.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() GraphicsCalculator.GetTextToLength(Text, 0, g, fnt, True, False))
        Assert.Equal("", GraphicsCalculator.GetTextToLength(Nothing, 10, g, fnt, True, False))
    End Sub
End Class
