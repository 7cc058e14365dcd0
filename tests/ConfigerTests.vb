Imports DalleTro.Configuration

Public Class ConfigerTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so the constructor rewrites this file before every
    ''' test and neither test sees the other's changes.
    ''' </summary>
    Private ReadOnly sFile As String = Path.Combine(Path.GetTempPath(), "ConfigerTests.xml")

    Public Sub New()
        File.WriteAllText(sFile, "<Configuration><General Language=""DE"" Empty="""" /><Server IP=""127.0.0.1"" /></Configuration>")
    End Sub

    <Fact>
    Public Sub LoadsReadsWritesAndSaves()
        Dim cfg As New Configer(sFile, "General")
        cfg.Load()
        Assert.Equal("DE", cfg("Language"))
        Assert.Equal("127.0.0.1", cfg("IP", "Server"))
        ' The third argument is used only when the attribute is absent: Port is missing, so "8080"
        ' comes back, while Empty exists with an empty value, so "" wins over "x".
        Assert.Equal("8080", cfg("Port", "Server", "8080"))
        Assert.Equal("", cfg("Empty", "General", "x"))

        cfg("Port", "Server") = "9090"
        cfg("Language") = "EN"
        ' A key in a section the file lacks is not kept: the reload below reads Nothing for it.
        cfg("Key", "Missing") = "dropped"
        Dim sOther As String = Path.Combine(Path.GetTempPath(), "ConfigerTests.Other.xml")
        cfg.Save(sOther)

        Dim saved As New Configer(sOther, "General")
        saved.Load()
        Assert.Equal("9090", saved("Port", "Server"))
        Assert.Equal("EN", saved("Language"))
        Assert.Null(saved("Key", "Missing"))
        ' Saving under another path also moves FileName to that path.
        Assert.Equal(sOther, cfg.FileName)
    End Sub

    <Fact>
    Public Sub ThrowsWithoutFileSectionOrLoadedDocument()
        ' Without a default section, reading a key without naming a section throws, and so does
        ' Load on a Configer built with no file.
        Dim NoSection As New Configer(sFile)
        NoSection.Load()
        Assert.Throws(Of NullReferenceException)(Function() NoSection("Language"))
        Assert.Throws(Of NullReferenceException)(Sub() Call New Configer().Load())
        Dim cfg As New Configer(sFile, "General")
        cfg.Load()
        ' A new file name drops the loaded document.
        cfg.FileName = sFile
        Assert.Throws(Of NullReferenceException)(Function() cfg("Language"))
        Assert.Throws(Of NullReferenceException)(Sub() cfg.Save())
    End Sub
End Class
