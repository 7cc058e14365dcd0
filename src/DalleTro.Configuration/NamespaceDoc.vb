''' <summary>
''' Provides a set of classes needed to Load and edit configuration files.
''' </summary>
''' <remarks>Actually Defined classes: <see cref="Configuration.Configer">Configer</see></remarks>
Friend Class NamespaceDoc

End Class
