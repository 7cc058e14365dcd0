Imports System.ComponentModel
Imports DalleTro.Configuration

''' <summary>
''' The language texts: read from the language file <see cref="FileName"/> (a child element per
''' section, an attribute per key) into a <see cref="TxtContainer"/>, and applied to the
''' registered forms.
''' </summary>
Partial Public Class ML
    Private Shared sFileName As String
    Private Shared tcTexts As TxtContainer
    Public Shared alForms As New ArrayList

    ''' <summary>
    ''' The language file. Setting it drops the texts read so far, so the next GetTxt reads the new
    ''' file.
    ''' </summary>
    Public Shared Property FileName() As String
        Get
            Return sFileName
        End Get
        Set(ByVal value As String)
            sFileName = value
            tcTexts = Nothing
        End Set
    End Property

    ''' <summary>The text of a key in a section; a missing one gives DefaultTxt.</summary>
    Public Shared Function GetTxt(ByVal Section As String, ByVal Key As String, Optional ByVal DefaultTxt As String = "") As String
        If tcTexts Is Nothing Then LoadTexts()
        Dim sTxt As String = tcTexts.GetTxt(Section & "/" & Key, Key)
        If sTxt Is Nothing Then Return DefaultTxt
        Return sTxt
    End Function

    ''' <summary>Registers a form for <see cref="SwitchLanguage"/>; with ApplyNow its texts are set at once.</summary>
    Public Shared Sub AddForm(ByVal frm As Form, ByVal ApplyNow As Boolean)
        alForms.Add(frm)
        If ApplyNow AndAlso TypeOf frm Is ILanguageSupportable Then CType(frm, ILanguageSupportable).ApplyLanguage()
    End Sub

    ''' <summary>Reads the language file again and applies its texts to the registered forms.</summary>
    Public Shared Sub SwitchLanguage()
        LoadTexts()
        For Each frm As Form In alForms
            If TypeOf frm Is ILanguageSupportable Then CType(frm, ILanguageSupportable).ApplyLanguage()
        Next
    End Sub

    Private Shared Sub LoadTexts()
        Dim cfgLanguage As New Configer(sFileName)
        cfgLanguage.Load()
        Dim tcNew As New TxtContainer
        For Each xnSection As Xml.XmlNode In cfgLanguage.Document.DocumentElement.ChildNodes
            If xnSection.Attributes Is Nothing Then Continue For
            ' The same key may stand in several sections, so the section is part of the
            ' container's key; "/" can't stand in an XML name.
            For Each xaKey As Xml.XmlAttribute In xnSection.Attributes
                tcNew.Add(New cTxtComponent(xnSection.Name & "/" & xaKey.Name, xaKey.Value))
            Next
        Next
        tcTexts = tcNew
    End Sub

    Partial Public Class TxtContainer
        Private m_TxtList As ArrayList
    End Class

    Public Structure TxtItemData
        Public tKey As String
        Public tTxt As String
    End Structure

    ''' <summary>One text of the container, with its key.</summary>
    Public Class cTxtComponent
        Implements IComponent

        Public TxtItem As TxtItemData
        Private isSite As ISite

        Public Event Disposed As EventHandler Implements IComponent.Disposed

        Public Sub New(ByVal Key As String, ByVal Txt As String)
            TxtItem.tKey = Key
            TxtItem.tTxt = Txt
        End Sub

        Public Property Site() As ISite Implements IComponent.Site
            Get
                Return isSite
            End Get
            Set(ByVal value As ISite)
                isSite = value
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            RaiseEvent Disposed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>Ties a text to its container; its Name is the text's key.</summary>
    Public Class cTxtSite
        Implements ISite

        Private icContainer As IContainer
        Private icComponent As IComponent
        Private sName As String

        Public Sub New(ByVal Container As IContainer, ByVal Component As IComponent)
            icContainer = Container
            icComponent = Component
        End Sub

        Public ReadOnly Property Component() As IComponent Implements ISite.Component
            Get
                Return icComponent
            End Get
        End Property

        Public ReadOnly Property Container() As IContainer Implements ISite.Container
            Get
                Return icContainer
            End Get
        End Property

        Public ReadOnly Property DesignMode() As Boolean Implements ISite.DesignMode
            Get
                Return False
            End Get
        End Property

        Public Property Name() As String Implements ISite.Name
            Get
                Return sName
            End Get
            Set(ByVal value As String)
                sName = value
            End Set
        End Property

        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class
End Class
