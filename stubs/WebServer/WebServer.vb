' Stand-in for the web services that BrineRia calls, which cannot be had here: the version
' manifest (vendor.example/brineria/version.json), the key service
' (apikeys.example/APIKEY_service/apikey.ashx), the error-report service
' (vendor.example/api/errorreport and its /ping) and the internet check
' (clients3.google.com/generate_204). One TLS listener on 127.0.0.1:443 answers for all of them;
' stubs/webserver.sh points those hosts here and makes Mono trust the certificate.
' The data folder holds server.pfx, version.json (written by the tester), keys.txt (one
' "nameId=secretKey" a line), reportkey.txt (the error service's API key) and reports\ (one JSON
' file for each stored report).
'   mono WebServer.exe serve <data folder>
'   mono WebServer.exe cipher <data folder> <path of BrineRia.exe>
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Xml

Module WebServer

    Private DataDir As String

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: WebServer.exe serve <data folder> | cipher <data folder> <BrineRia.exe>")
            Return 2
        End If
        DataDir = args(1)
        If args(0) = "cipher" AndAlso args.Length >= 3 Then
            Return WriteCipher(args(2))
        End If

        Dim cert As New X509Certificate2(Path.Combine(DataDir, "server.pfx"), "standin")
        Dim listener As New TcpListener(IPAddress.Loopback, 443)
        listener.Start()
        Console.WriteLine("Listening on https://127.0.0.1:443, data in " & DataDir)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client, cert)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Function

    ''' <summary>Answers one request on the connection, then closes it.</summary>
    Private Sub Serve(client As TcpClient, cert As X509Certificate2)
        Try
            Using ssl As New SslStream(client.GetStream())
                ssl.AuthenticateAsServer(cert)
                Dim head As String = ReadHead(ssl)
                If head Is Nothing Then Return
                Dim lines As String() = head.Split({vbCrLf}, StringSplitOptions.None)
                Dim requestLine As String() = lines(0).Split(" "c)
                Dim method As String = requestLine(0)
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each line As String In lines.Skip(1)
                    Dim colon As Integer = line.IndexOf(":"c)
                    If colon > 0 Then headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
                Next

                Dim body As String = ""
                Dim length As Integer
                ' Only a body announced by Content-Length is read; a request sent with chunked
                ' transfer encoding, which HTTP/1.1 allows, reaches Route with an empty body and
                ' its chunks left unread.
                If headers.ContainsKey("Content-Length") AndAlso Integer.TryParse(headers("Content-Length"), length) AndAlso length > 0 Then
                    ' Mono's HttpClient asks before sending a body.
                    If headers.ContainsKey("Expect") Then WriteText(ssl, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    Dim buffer(length - 1) As Byte
                    Dim read As Integer = 0
                    While read < length
                        Dim n As Integer = ssl.Read(buffer, read, length - read)
                        If n = 0 Then Exit While
                        read += n
                    End While
                    body = Encoding.UTF8.GetString(buffer, 0, read)
                End If

                Dim text As String = ""
                Dim status As Integer = Route(method, requestLine(1), headers, body, text)
                Dim host As String = Nothing
                headers.TryGetValue("Host", host)
                Console.WriteLine($"{method} {host}{requestLine(1)} -> {status}")
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
                ' Every response closes the connection, so HTTP/1.1 persistent connections are not
                ' kept and each request from a client needs a new TLS handshake.
                WriteText(ssl, $"HTTP/1.1 {status} {CType(status, HttpStatusCode)}" & vbCrLf &
                               $"Content-Type: {If(text.StartsWith("{"), "application/json", "text/plain")}; charset=utf-8" & vbCrLf &
                               $"Content-Length: {bytes.Length}" & vbCrLf &
                               "Connection: close" & vbCrLf & vbCrLf)
                If method <> "HEAD" AndAlso status <> 204 Then ssl.Write(bytes, 0, bytes.Length)
                ssl.Flush()
            End Using
        Catch ex As Exception
            Console.WriteLine("Connection failed: " & ex.Message)
        Finally
            client.Close()
        End Try
    End Sub

    Private Function Route(method As String, target As String, headers As Dictionary(Of String, String), body As String, ByRef text As String) As Integer
        Dim question As Integer = target.IndexOf("?"c)
        Dim urlPath As String = If(question < 0, target, target.Substring(0, question))
        Dim query As String = If(question < 0, "", target.Substring(question + 1))

        Select Case urlPath.ToLowerInvariant()
            Case "/generate_204"
                Return 204

            Case "/brineria/version.json"
                Dim manifest As String = Path.Combine(DataDir, "version.json")
                If Not File.Exists(manifest) Then
                    text = "No manifest."
                    Return 404
                End If
                text = File.ReadAllText(manifest)
                Return 200

            Case "/apikey_service/apikey.ashx"
                Dim nameId As String = query.Split("&"c).
                    Where(Function(p) p.StartsWith("nameId=", StringComparison.OrdinalIgnoreCase)).
                    Select(Function(p) Uri.UnescapeDataString(p.Substring(7))).FirstOrDefault()
                Dim secretKey As String = FindKey(nameId)
                If secretKey Is Nothing Then
                    text = "Unknown nameId."
                    Return 404
                End If
                text = $"{{""nameId"":""{nameId}"",""secretKey"":""{secretKey}""}}"
                Return 200

            Case "/api/errorreport/ping"
                text = "pong"
                Return 200

            Case "/api/errorreport"
                Dim sentKey As String = Nothing
                If method <> "POST" OrElse Not headers.TryGetValue("X-API-KEY", sentKey) OrElse
                   sentKey <> File.ReadAllText(Path.Combine(DataDir, "reportkey.txt")).Trim() Then
                    text = "{""status"":""error"",""message"":""Invalid API key.""}"
                    Return 401
                End If
                Dim folder As String = Path.Combine(DataDir, "reports")
                Directory.CreateDirectory(folder)
                File.WriteAllText(Path.Combine(folder, $"report-{DateTime.UtcNow:yyyyMMdd-HHmmss-fffffff}.json"), body)
                text = "{""status"":""success"",""message"":""Report stored.""}"
                Return 200
        End Select

        text = "Not found."
        Return 404
    End Function

    ''' <summary>The secretKey of nameId in keys.txt, or Nothing.</summary>
    Private Function FindKey(nameId As String) As String
        For Each line As String In File.ReadAllLines(Path.Combine(DataDir, "keys.txt"))
            Dim equals As Integer = line.IndexOf("="c)
            If equals > 0 AndAlso line.Substring(0, equals).Trim() = nameId Then Return line.Substring(equals + 1).Trim()
        Next
        Return Nothing
    End Function

    Private Function ReadHead(stream As Stream) As String
        Dim head As New List(Of Byte)
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return Nothing
            head.Add(CByte(b))
            If head.Count >= 4 AndAlso head(head.Count - 4) = 13 AndAlso head(head.Count - 3) = 10 AndAlso
               head(head.Count - 2) = 13 AndAlso head(head.Count - 1) = 10 Then
                Return Encoding.ASCII.GetString(head.ToArray(), 0, head.Count - 4)
            End If
        Loop
    End Function

    Private Sub WriteText(stream As Stream, text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Makes ApiKeyEncoded for this machine as BrineRia itself would: fetches the key service's
    ''' secret with ApiKeyService.HentApiKeyAsync and keeps it with SaveSecret (as the main window
    ''' does at first start), encrypts reportkey.txt with SecretStore.CreateCipherForSettings, and
    ''' writes the cipher into the program's user.config. This assembly's company is BrineRia, so
    ''' the secret and salt land in BrineRia's folder. Mono reads user-scoped values only from
    ''' user.config (it drops those of BrineRia.exe.config); the file lies in
    ''' LocalApplicationData/company/(exe name)_Url_(SHA-1 of the exe's code base) and declares
    ''' its own section, as the files Mono writes do.
    ''' </summary>
    Private Function WriteCipher(exePath As String) As Integer
        Dim program As Reflection.Assembly = Reflection.Assembly.LoadFrom(Path.GetFullPath(exePath))
        Dim keyService As Type = program.GetType("BrineRia.ApiKeyService")
        Dim fetch As Object = keyService.GetMethod("HentApiKeyAsync").Invoke(Nothing, Nothing)
        Dim response As Object = fetch.Result
        If response Is Nothing Then
            Console.Error.WriteLine("The key service gave no secret; is the stand-in running?")
            Return 1
        End If
        keyService.GetMethod("SaveSecret").Invoke(Nothing, {response.secretKey})
        Dim reportKey As String = File.ReadAllText(Path.Combine(DataDir, "reportkey.txt")).Trim()
        Dim cipher As String = CStr(program.GetType("BrineRia.SecretStore").GetMethod("CreateCipherForSettings").Invoke(Nothing, {reportKey}))

        Dim hash As String
        Using sha1 = System.Security.Cryptography.SHA1.Create()
            hash = String.Concat(sha1.ComputeHash(Encoding.UTF8.GetBytes(program.EscapedCodeBase)).Select(Function(b) b.ToString("x2")))
        End Using
        Dim company As String = program.GetCustomAttributes(GetType(Reflection.AssemblyCompanyAttribute), False).Cast(Of Reflection.AssemblyCompanyAttribute)().Single().Company
        Dim userConfig As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                                company, $"{Path.GetFileName(program.Location)}_Url_{hash}", "user.config")
        Directory.CreateDirectory(Path.GetDirectoryName(userConfig))
        Dim config As New XmlDocument()
        If File.Exists(userConfig) Then config.Load(userConfig) Else config.LoadXml("<configuration/>")

        Const SystemAssembly As String = "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"
        Dim root As XmlElement = config.DocumentElement
        Dim sections As XmlElement = Child(root, "configSections", Nothing, Nothing)
        root.PrependChild(sections)
        Dim group As XmlElement = Child(sections, "sectionGroup", "name", "userSettings")
        group.SetAttribute("type", "System.Configuration.UserSettingsGroup, " & SystemAssembly)
        Child(group, "section", "name", "BrineRia.My.MySettings").SetAttribute("type", "System.Configuration.ClientSettingsSection, " & SystemAssembly)
        Dim settings As XmlElement = Child(Child(root, "userSettings", Nothing, Nothing), "BrineRia.My.MySettings", Nothing, Nothing)
        Dim setting As XmlElement = Child(settings, "setting", "name", "ApiKeyEncoded")
        setting.SetAttribute("serializeAs", "String")
        Child(setting, "value", Nothing, Nothing).InnerText = cipher
        config.Save(userConfig)
        Console.WriteLine("ApiKeyEncoded written to " & userConfig)
        Return 0
    End Function

    ''' <summary>The child element with that name (and attribute value), added when missing.</summary>
    Private Function Child(parent As XmlElement, name As String, attribute As String, value As String) As XmlElement
        For Each node As XmlNode In parent.ChildNodes
            Dim element = TryCast(node, XmlElement)
            If element IsNot Nothing AndAlso element.Name = name AndAlso (attribute Is Nothing OrElse element.GetAttribute(attribute) = value) Then Return element
        Next
        Dim added As XmlElement = parent.OwnerDocument.CreateElement(name)
        If attribute IsNot Nothing Then added.SetAttribute(attribute, value)
        parent.AppendChild(added)
        Return added
    End Function

End Module
