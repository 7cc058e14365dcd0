Partial Class frmLoader
    Implements ILanguageSupportable

    ''' <summary>
    ''' Called by ML.AddForm and ML.SwitchLanguage to refresh this form's texts.
    ''' </summary>
    Public Sub ApplyLanguage() Implements ILanguageSupportable.ApplyLanguage
        MAIN.FormatForm(Me, "frmLoader", True, True, False, False)
    End Sub
End Class
