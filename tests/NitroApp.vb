' An app of the test's own, started as a user starts one: mono NitroJS.exe path/manifest.json.
' Its page reports through note(text), which appends a line to out.txt in the app's folder.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class NitroApp
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
#If DEBUG Then
    Public Shared ReadOnly ExeFolder As String = Path.Combine(Root, "src", "bin", "Debug", "net48")
#Else
    Public Shared ReadOnly ExeFolder As String = Path.Combine(Root, "src", "bin", "Release", "net48")
#End If
    Public ReadOnly Name As String
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("nitro").FullName
    Private process As Process
    Private ReadOnly errors As New Text.StringBuilder

    Public Sub New(name As String, script As String, Optional permissions As String = """app"", ""fs""", Optional version As Integer = 3, Optional firstRun As Boolean = False)
        Me.Name = name
        Dim icon = If(version >= 2, ", ""icon"": ""*/icon.png""", "")
        Dim runtime = If(version = 3, ", ""runtime"": {""version"": ""1.0.0.6"", ""gpu_acceleration"": ""false""}", "")
        File.WriteAllText(Path.Combine(Folder, "manifest.json"), "{""manifest_version"": " & version & ", ""application"": {""name"": """ & name &
                          """, ""version"": ""1.2.3"", ""homepage"": ""*/index.html""" & icon & ", ""permissions"": [" & permissions & "]}" & runtime & "}")
        Page("index.html", name & " page", script)
        File.Copy(Path.Combine(Root, "example", "icon.png"), Path.Combine(Folder, "icon.png"))
        If Directory.Exists(SessionFolder) Then Directory.Delete(SessionFolder, True)
        If Not firstRun Then
            Directory.CreateDirectory(SessionFolder)
            File.Create(Path.Combine(SessionFolder, "perm.ok")).Close()
        End If
    End Sub

    ' Writes a page of the app; its script has note(text).
    Public Function Page(fileName As String, title As String, script As String) As String
        File.WriteAllText(Path.Combine(Folder, fileName), "<html><head><title>" & title & "</title></head><body><div id='box' class='c'>x</div><script>" &
                          "var OUT = '" & Path.Combine(Folder, "out.txt") & "'; function note(s) { fs.writeFile(OUT, s + '\n', true); }" & vbLf & script & "</script></body></html>")
        Return Path.Combine(Folder, fileName)
    End Function

    Public ReadOnly Property SessionFolder As String
        Get
            Return Path.Combine(ExeFolder, Name & "_session")
        End Get
    End Property

    ' Starts the app, ending it first if it runs.
    Public Function Start() As NitroApp
        Run("pkill", "-f " & Folder)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(ExeFolder, "NitroJS.exe") & """ """ & Path.Combine(Folder, "manifest.json") & """")
        info.Environment("PATH") = Path.Combine(Root, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH")
        info.RedirectStandardError = True
        process = Process.Start(info)
        AddHandler process.ErrorDataReceived, Sub(sender, e) errors.AppendLine(e.Data)
        process.BeginErrorReadLine()
        Return Me
    End Function

    ' The lines the page noted, once it noted one that starts with last.
    Public Function Notes(last As String) As String()
        Dim out = Path.Combine(Folder, "out.txt")
        For i = 1 To 300
            If File.Exists(out) Then
                Dim lines = File.ReadAllLines(out)
                If lines.Any(Function(l) l.StartsWith(last)) Then Return lines
            End If
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException("the page did not note " & last & ": " & If(File.Exists(out), File.ReadAllText(out), "nothing") & vbLf & errors.ToString())
    End Function

    ' Waits for the app to end by itself, as app.close() ends it.
    Public Function Exited() As Boolean
        Return process.WaitForExit(30000)
    End Function

    ' The X window whose name matches the pattern, waited for; Nothing if none comes.
    Public Shared Function Window(pattern As String) As String
        Dim found = ""
        Eventually(Function()
                       found = Xdotool("search --name """ & pattern & """").Split(vbLf).First()
                       Return found <> ""
                   End Function)
        Return If(found = "", Nothing, found)
    End Function

    ' Whether no X window's name matches the pattern, waited for.
    Public Shared Function Gone(pattern As String) As Boolean
        Return Eventually(Function() Xdotool("search --name """ & pattern & """") = "")
    End Function

    ' Whether the check comes true within 30 seconds.
    Public Shared Function Eventually(check As Func(Of Boolean)) As Boolean
        For i = 1 To 150
            If check() Then Return True
            Threading.Thread.Sleep(200)
        Next
        Return False
    End Function

    ' Answers a dialog as a user does: focuses the window with that title, types the text, presses the keys
    ' (again, should the dialog not have taken them).
    Public Shared Sub Answer(title As String, Optional text As String = "", Optional keys As String = "Return")
        Dim w = Window("^" & title & "$")
        Assert.NotNull(w)
        Threading.Thread.Sleep(500)
        Xdotool("windowfocus --sync " & w)
        If text <> "" Then Xdotool("type --delay 50 """ & text & """")
        For i = 1 To 5
            Xdotool("windowfocus --sync " & w)
            Xdotool("key --delay 300 " & keys)
            For j = 1 To 10
                If Xdotool("getwindowname " & w) = "" Then Return
                Threading.Thread.Sleep(200)
            Next
        Next
    End Sub

    Public Shared Function Xdotool(args As String) As String
        Return Run("xdotool", args)
    End Function

    ' A property of the X window with that id, as xprop prints it.
    Public Shared Function Xprop(window As String, prop As String) As String
        Return Run("xprop", "-id " & window & " " & prop)
    End Function

    Public Shared Function Run(file As String, args As String) As String
        Dim info As New ProcessStartInfo(file, args) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(info)
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text.Trim()
        End Using
    End Function

    Private Shared Function FindRoot() As String
        Dim dir = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "src", "NitroJS.vbproj"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return dir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("pkill", "-f " & Folder)
        process?.WaitForExit(5000)
        Directory.Delete(Folder, True)
        If Directory.Exists(SessionFolder) Then Directory.Delete(SessionFolder, True)
    End Sub
End Class
