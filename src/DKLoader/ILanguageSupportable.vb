''' <summary>
''' Implemented by types that can apply a language through ApplyLanguage.
''' </summary>
Public Interface ILanguageSupportable

#Region "Public Methods & Functions"

  Sub ApplyLanguage()

#End Region

End Interface
