' Stand-in for the Datakey remoting web service that commands the handhelds: it answers the SOAP
' calls that DKLoader's proxies make (DatakeyWS and DatakeySWS) and sends the files of a release
' folder over plain HTTP GET. Start: DatakeyServer.exe <port> <release folder>
'
' The release folder holds the files and manifest.txt, one "Key=Value" a line:
'   Version=V_2.0            the version of the release
'   Program=<device path>    the program to start after the update
'   Start=0|1  WarmBoot=0|1  ColdBoot=0|1
'   File=<name in the folder>;<path on the device>;<run flag 0|1>   (one line per file)
' Mobile.P12 in the folder is the certificate whose MD5 the secure calls must carry.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Module Server
    Private sFolder As String
    Private iPort As Integer

    Sub Main(ByVal Args() As String)
        iPort = CInt(Args(0))
        sFolder = Path.GetFullPath(Args(1))
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
        Listener.Start()
        Console.WriteLine("Datakey server stand-in on http://127.0.0.1:" & iPort & "/, release folder " & sFolder)
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Try
                If Context.Request.HttpMethod = "POST" Then
                    AnswerSoap(Context)
                Else
                    SendFile(Context)
                End If
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                Context.Response.StatusCode = 500
            End Try
            Context.Response.Close()
        Loop
    End Sub

    Private Sub SendFile(ByVal Context As HttpListenerContext)
        Dim sFile As String = Path.Combine(sFolder, Path.GetFileName(Uri.UnescapeDataString(Context.Request.Url.AbsolutePath)))
        If Not File.Exists(sFile) Then
            Context.Response.StatusCode = 404
            Return
        End If
        Dim bytes() As Byte = File.ReadAllBytes(sFile)
        Context.Response.ContentLength64 = bytes.Length
        Context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        Console.WriteLine("GET " & Path.GetFileName(sFile) & " (" & bytes.Length & " bytes)")
    End Sub

    ''' <summary>Reads the call from the SOAP body and answers &lt;NameResponse&gt;&lt;NameResult&gt; in its namespace.</summary>
    Private Sub AnswerSoap(ByVal Context As HttpListenerContext)
        Dim Request As New XmlDocument
        Request.Load(Context.Request.InputStream)
        Dim Body As XmlNode = Request.DocumentElement.Item("Body", "http://schemas.xmlsoap.org/soap/envelope/")
        Dim Method As XmlElement = Nothing
        For Each Node As XmlNode In Body.ChildNodes
            If Node.NodeType = XmlNodeType.Element Then Method = Node : Exit For
        Next
        Dim sResult As String
        Select Case Method.LocalName
            Case "GetData"
                sResult = RunScript(Arg(Method, "SPNAME"), Arg(Method, "DATA"))
            Case "ExecuteScript"
                If Method.NamespaceURI = "http://tempuri.org/" AndAlso Arg(Method, "HashCode") <> CertificateHash() Then
                    Console.WriteLine(Arg(Method, "ScriptName") & ": refused, wrong hash code")
                    sResult = "4712|The device's certificate is not accepted."
                Else
                    sResult = RunScript(Arg(Method, "ScriptName"), Arg(Method, "ParameterArray"))
                End If
            Case Else
                sResult = "4711|Unknown call " & Method.LocalName
        End Select

        Dim Answer As New MemoryStream
        Using Writer As XmlWriter = XmlWriter.Create(Answer, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
            Writer.WriteStartElement("soap", "Envelope", "http://schemas.xmlsoap.org/soap/envelope/")
            Writer.WriteStartElement("soap", "Body", "http://schemas.xmlsoap.org/soap/envelope/")
            Writer.WriteStartElement(Method.LocalName & "Response", Method.NamespaceURI)
            Writer.WriteElementString(Method.LocalName & "Result", Method.NamespaceURI, sResult)
            Writer.WriteEndDocument()
        End Using
        Dim bytes() As Byte = Answer.ToArray
        Context.Response.ContentType = "text/xml; charset=utf-8"
        Context.Response.ContentLength64 = bytes.Length
        Context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Function Arg(ByVal Method As XmlElement, ByVal Name As String) As String
        Dim Node As XmlElement = Method.Item(Name, Method.NamespaceURI)
        If Node Is Nothing Then Return ""
        Return Node.InnerText
    End Function

    ''' <summary>Answers "code|text|payload", with an empty code for success.</summary>
    Private Function RunScript(ByVal ScriptName As String, ByVal Arguments As String) As String
        Console.WriteLine(ScriptName & " " & Arguments)
        Select Case ScriptName
            Case "DKLOADER_GET_VERSION"
                Return "||" & VersionAnswer()
            Case "DKLOADER_SET_VERSION"
                Console.WriteLine("DKLOADER_SET_VERSION: the device set its version")
                Return "||"
            Case Else
                Return "4711|Unknown script " & ScriptName
        End Select
    End Function

    ''' <summary>
    ''' Version, program, start flag, warm boot flag, cold boot flag, an empty field, then the files
    ''' as CSV: URL, path on the device, size in bytes, run flag.
    ''' </summary>
    Private Function VersionAnswer() As String
        Dim htManifest As New Dictionary(Of String, String)
        Dim Csv As New StringBuilder("URL,Path,Size,Execute")
        For Each sLine As String In File.ReadAllLines(Path.Combine(sFolder, "manifest.txt"))
            Dim iEqual As Integer = sLine.IndexOf("=")
            If sLine.StartsWith("#") OrElse iEqual < 0 Then Continue For
            Dim sKey As String = sLine.Substring(0, iEqual).Trim
            Dim sValue As String = sLine.Substring(iEqual + 1).Trim
            If sKey = "File" Then
                Dim Parts() As String = sValue.Split(";"c)
                Csv.Append(vbLf & "http://127.0.0.1:" & iPort & "/" & Uri.EscapeDataString(Parts(0)) & "," & Parts(1) & "," & New FileInfo(Path.Combine(sFolder, Parts(0))).Length & "," & Parts(2))
            Else
                htManifest(sKey) = sValue
            End If
        Next
        Return String.Join("|", New String() {htManifest("Version"), htManifest("Program"), htManifest("Start"), htManifest("WarmBoot"), htManifest("ColdBoot"), "", Csv.ToString})
    End Function

    ''' <summary>The MD5 of the release folder's Mobile.P12 as 32 lowercase hex characters.</summary>
    Private Function CertificateHash() As String
        Using md5 As MD5 = MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(File.ReadAllBytes(Path.Combine(sFolder, "Mobile.P12")))).Replace("-", "").ToLower
        End Using
    End Function
End Module
