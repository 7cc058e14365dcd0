Imports System.Threading
Imports DalleTro.Windows.Forms

''' <summary>
''' Shares the "Windows" collection with LoaderTests, so this dialog and the loader's dialogs are
''' not on screen at the same time.
''' </summary>
<Collection("Windows")>
Public Class DialogBoxTests
    <Fact>
    Public Sub ReturnsTheButtonPressedWithItsCaption()
        ' With these captions, the retry/cancel combination shows "Wieder" for retry and "Zurück"
        ' for cancel, as the asserts below expect.
        DialogBox.ChangeButtonsText("OK", "Zurück", "Abbruch", "Wieder", "Ignor.", "Ja", "Nein")
        Dim Result As DialogResult
        Dim Shown As Task = OnUiThread(Sub() Result = DialogBox.Show("Server nicht erreichbar", DialogBox.BtnCombination.cmbBtnRetrCancl, Icons.ico_Warning_24, Sounds.sndWarn, "Fehler", 0, Nothing))
        Dim Found As New List(Of Form)
        ' Polls every 100 ms until the dialog is open. If Show returns first, the loop also stops,
        ' and Found(0) then fails.
        While Found.Count = 0 AndAlso Not Shown.IsCompleted
            Thread.Sleep(100)
            Found = OpenDialogs(New HashSet(Of Form))
        End While
        Assert.Equal("Fehler", Found(0).Text)
        Assert.Equal("Server nicht erreichbar", TextOf(Found(0)))
        Assert.Equal({"Wieder", "Zurück"}, ButtonsOf(Found(0)))
        Press(Found(0), "Zurück")
        ' Press only posts the click to the dialog's thread, so the test waits up to 10 s for Show
        ' to return.
        Assert.True(Shown.Wait(10000))
        ' "Zurück" is the cancel caption, so Cancel is returned.
        Assert.Equal(DialogResult.Cancel, Result)
    End Sub
End Class
