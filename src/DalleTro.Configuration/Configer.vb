''' <summary>
''' Is a collection of configuration file related methods and functions
''' </summary>
Public Class Configer
    Private sFileName As String
    Private Doc As Xml.XmlDocument
    Private sGeneralSection As String

    ''' <summary>
    ''' Creates a new <see cref="Configer">Configer</see> Object
    ''' </summary>
    ''' <remarks>Use This constructor when the Filename and the GeneralSection Properties are setted manualy</remarks>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Creates a new <see cref="Configer">Configer</see> Object using the specified file as the Filename Property
    ''' </summary>
    ''' <param name="FileName">Specifies the Filename Property</param>
    ''' <remarks>if this COnstructor is used, the GeneralSection is preferred to set mannualy</remarks>
    Public Sub New(ByVal FileName As String)
        Me.New()
        Me.sFileName = FileName
    End Sub
    ''' <summary>
    ''' Creates a new <see cref="Configer">Configer</see> Object using the specified file and section as the Filename Property and the GeneralSection Property
    ''' </summary>
    ''' <param name="FileName">Specifies the Filename Property</param>
    ''' <param name="GeneralSection">Specifies the GeneralSection Property</param>
    Public Sub New(ByVal FileName As String, ByVal GeneralSection As String)
        Me.New(FileName)
        sGeneralSection = GeneralSection
    End Sub
    ''' <summary>
    ''' Specifies the Filename of the Configuration File
    ''' </summary>
    Public Property FileName() As String
        Get
            Return sFileName
        End Get
        Set(ByVal vFileName As String)
            sFileName = vFileName
            ' Changing the file name discards the loaded document, so reads, writes and Save throw
            ' until Load is called again.
            Me.Doc = Nothing
        End Set
    End Property
    ''' <summary>
    ''' Returns the live document, so changes made through it are saved. It is Nothing until Load
    ''' and is replaced by each Load.
    ''' </summary>
    Public ReadOnly Property Document() As Xml.XmlDocument
        Get
            Return Doc
        End Get
    End Property
    ''' <summary>
    ''' Specifies the Name of the GeneralSection (Default Section of the Configurartion file)
    ''' </summary>
    Public Property GeneralSection() As String
        Get
            Return sGeneralSection
        End Get
        Set(ByVal vGeneralSection As String)
            sGeneralSection = vGeneralSection
        End Set
    End Property
    ''' <summary>
    ''' Gets or Sets a value of a specified key in the general section
    ''' </summary>
    ''' <param name="Name">the key name</param>
    ''' <remarks>Raises a Null Reference Exception if the section hasn't been load.</remarks>
    Default Public Property Item(ByVal Name As String) As String
        Get
            ' Only Nothing is rejected; an empty section name passes and finds no section.
            If Me.sGeneralSection Is Nothing Then Throw New NullReferenceException("GeneralSection Property has not been initialized.")
            Return Me(Name, sGeneralSection)
        End Get
        Set(ByVal Value As String)
            If Me.sGeneralSection Is Nothing Then Throw New NullReferenceException("GeneralSection Property has not been initialized.")
            Me(Name, sGeneralSection) = Value
        End Set
    End Property
    ''' <summary>
    ''' Gets or Sets a value of a specified key in the specified section
    ''' </summary>
    ''' <param name="Name">The Key name</param>
    ''' <param name="Section">The section Name</param>
    ''' <remarks>Raises a Null Reference Exception if the section hasn't been load.</remarks>
    Default Public Property Item(ByVal Name As String, ByVal Section As String) As String
        Get
            If Me.Doc Is Nothing Then Throw New NullReferenceException("Configuration file has not been loaded yet")
            ' Only direct children of the root element count as sections; deeper elements are
            ' never searched.
            For Each objnode As Xml.XmlNode In Me.Doc.DocumentElement.ChildNodes
                If objnode.Name = Section Then
                    Dim attr As Xml.XmlAttribute
                    attr = objnode.Attributes(Name)
                    If attr Is Nothing Then
                        ' Nothing means both "key missing" and "section missing"; the
                        ' default-value overload relies on this. An empty attribute value returns
                        ' "", not the default.
                        Return Nothing
                    Else
                        Return attr.Value
                    End If
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal Value As String)
            If Me.Doc Is Nothing Then Throw New NullReferenceException("Configuration file has not been loaded yet")
            ' Every direct child of the root with this name is updated, while the getter reads
            ' only the first. If no such section exists, nothing is created and the value is
            ' dropped.
            For Each node As Xml.XmlNode In Me.Doc.DocumentElement.ChildNodes
                If node.Name = Section Then
                    Dim attr As Xml.XmlAttribute = node.Attributes(Name)
                    If attr Is Nothing Then            'Si la llave no existe..
                        ' The attribute is created by the same document so it can be appended to
                        ' that document's node.
                        attr = Me.Doc.CreateAttribute(Name)  'Creala
                        node.Attributes.Append(attr)
                    End If
                    attr.Value = Value          'Modifica el valor de la llave
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' Gets a value of a specified key in the specified section
    ''' </summary>
    ''' <param name="Name">The Key name</param>
    ''' <param name="Section">The Section name</param>
    ''' <param name="DefaultValue">A default value to be returned if the key is not found</param>
    ''' <remarks>Raises a Null Reference Exception if the section hasn't been load.</remarks>
    Default Public ReadOnly Property Item(ByVal Name As String, ByVal Section As String, ByVal DefaultValue As String) As String
        Get
            Dim value As String = Me(Name, Section)
            If value Is Nothing Then Return DefaultValue
            Return value
        End Get
    End Property
    ''' <summary>
    ''' Loads the Specified configuration file.
    ''' </summary>
    ''' <remarks>Raises a Null Reference Exception if FileName not yet set.</remarks>
    Public Sub Load()
        If Me.sFileName Is Nothing Then Throw New NullReferenceException("Filename not yet initialized")
        ' If Doc.Load throws, Doc is left as a new document with no root element rather than
        ' Nothing, so the "not loaded" checks no longer catch it.
        Me.Doc = New Xml.XmlDocument()
        ' With no resolver, external DTDs or entities referenced by the file are not fetched.
        Me.Doc.XmlResolver = Nothing
        Me.Doc.Load(Me.FileName)
    End Sub
    ''' <summary>
    ''' Loads the Specified configuration file.
    ''' </summary>
    ''' <param name="FileName">The configuration file</param>
    ''' <remarks>Raises a Null Reference Exception if FileName Is Null</remarks>
    Public Sub Load(ByVal FileName As String)
        If FileName Is Nothing Then Throw New NullReferenceException("Filename can not be Null")
        ' Assigns the field rather than the FileName property, because going through the property
        ' would clear the document right before it is reloaded.
        Me.sFileName = FileName
        Load()
    End Sub

    ''' <summary>
    ''' Saves the current configuration file using the FileName Property
    ''' </summary>
    ''' <remarks>Raises a Null Reference Exception if the FileName hasn't been setted or the specified section hasn't been loaded</remarks>
    Public Sub Save()
        If Me.sFileName Is Nothing Then Throw New NullReferenceException("Filename not yet initialized")
        If Me.Doc Is Nothing Then Throw New NullReferenceException("Configuration file has not been Loaded yet")
        Me.Doc.Save(sFileName)
    End Sub
    ''' <summary>
    ''' Saves the current configuration file using the inputed filename
    ''' </summary>
    ''' <param name="FileName">The filename</param>
    ''' <remarks>Raises a Null Reference Exception if FileName Is Null</remarks>
    Public Sub Save(ByVal FileName As String)
        If FileName Is Nothing Then Throw New NullReferenceException("Filename can not be Null")
        ' Assigns the field rather than the FileName property, so the loaded document survives and
        ' Save can write it to the new file.
        Me.sFileName = FileName
        Save()
    End Sub


End Class
