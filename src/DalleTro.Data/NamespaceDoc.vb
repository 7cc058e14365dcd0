''' <summary>
''' Declares an empty class with no members, visible only inside its assembly.
''' </summary>
Friend Class NamespaceDoc
End Class
