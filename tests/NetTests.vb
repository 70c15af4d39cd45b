Imports System.Net
Imports System.Net.Sockets

' Downloads, uploads and checks of the network, against servers on 127.0.0.1.
Public Class NetTests

    <Fact>
    Public Sub FilesTravelToAndFromServers()
        ' Only /secure.txt asks for Basic authentication, so on other paths c.User stays Nothing
        ' and the password check is skipped.
        Dim web As New HttpListener With {.AuthenticationSchemeSelectorDelegate = Function(r) If(r.Url.AbsolutePath = "/secure.txt", AuthenticationSchemes.Basic, AuthenticationSchemes.Anonymous)}
        Dim port = FreePort(), ftpPort = FreePort()
        web.Prefixes.Add("http://127.0.0.1:" & port & "/")
        web.Start()
        Dim uploaded = ""
        ' Every reply is "content of" plus the path, even after a 401, so the download notes can
        ' be predicted; a POST body is kept in uploaded.
        Dim serving = Task.Run(Sub()
                                   Do While web.IsListening
                                       Dim c = web.GetContext()
                                       Dim body = "content of " & c.Request.Url.AbsolutePath
                                       If c.Request.HttpMethod = "POST" Then uploaded = New StreamReader(c.Request.InputStream).ReadToEnd()
                                       If c.User IsNot Nothing AndAlso CType(c.User.Identity, HttpListenerBasicIdentity).Password <> "secret" Then c.Response.StatusCode = 401
                                       Dim bytes = Text.Encoding.UTF8.GetBytes(body)
                                       c.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                       c.Response.Close()
                                   Loop
                               End Sub)
        Dim ftpFolder = Directory.CreateTempSubdirectory("ftp").FullName
        Using app = New NitroApp("Net App", "var d = OUT.replace('out.txt', ''), web = 'http://127.0.0.1:" & port & "/';" &
                                 "note('upload ' + net.uploadFile(d + 'manifest.json', web + 'upload', '', ''));" &
                                 "note('ftp ' + net.uploadFileFTP(d + 'manifest.json', 'ftp://127.0.0.1:" & ftpPort & "/up.json', 'user', 'secret')); note('ftp refused ' + net.uploadFileFTP(d + 'manifest.json', 'ftp://127.0.0.1:" & ftpPort & "/no.json', 'user', 'wrong'));" &
                                 "note('ping ' + net.ping('127.0.0.1') + ' ' + typeof net.online());" &
                                 "net.downloadFile(web + 'file.txt', d + 'down.txt', function (p) { note('progress ' + p) }, function () { note('downloaded ' + fs.readFile(d + 'down.txt')) });" &
                                 "net.secureDownloadFile(web + 'secure.txt', d + 'secure.txt', 'user', 'secret', function (p) { }, function () { note('secured ' + fs.readFile(d + 'secure.txt')) });", permissions:="""fs"", ""net""")
            ' pyftpdlib serves ftpFolder with write access for user, with password secret; the
            ' one-second sleep lets it listen before the app's uploads, which run at once.
            Using ftp = Process.Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & ftpPort & " -w -d " & ftpFolder & " -u user -P secret")
                Threading.Thread.Sleep(1000)
                app.Start()
                ' A dialog titled Upload Error is expected, from the one upload expected to fail,
                ' and Return answers it.
                NitroApp.Answer("Upload Error")
                Dim notes = app.Notes("ping")
                Dim manifest = File.ReadAllText(Path.Combine(app.Folder, "manifest.json"))
                Assert.Equal({"upload true", "ftp true", "ftp refused false", "ping true boolean"}, notes.Take(4))
                ' Contains rather than Equal lets the POST body hold more than the manifest's
                ' text.
                Assert.Contains(manifest, uploaded)
                Assert.Equal(manifest, File.ReadAllText(Path.Combine(ftpFolder, "up.json")))
                ' The downloads report through later callbacks, so each note is waited for in turn
                ' before the full list is checked.
                app.Notes("downloaded")
                notes = app.Notes("secured")
                Assert.Contains("progress 100", notes)
                Assert.Contains("downloaded content of /file.txt", notes)
                Assert.Contains("secured content of /secure.txt", notes)
                ftp.Kill()
            End Using
        End Using
        web.Stop()
    End Sub

    ''' <summary>
    ''' Port 0 makes the system pick a free loopback port, which is read back and released for a
    ''' server to take.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function
End Class
