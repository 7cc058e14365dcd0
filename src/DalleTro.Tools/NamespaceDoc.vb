''' -----------------------------------------------------------------------------
''' Project	: Tools
''' Class	: NamespaceDoc
''' -----------------------------------------------------------------------------
''' <summary>
''' Contains all documentation related to the DalleTro.Tools namespace.
''' </summary>
''' -----------------------------------------------------------------------------
Friend Class NamespaceDoc
End Class
