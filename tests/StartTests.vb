' Starting an app, and the first-run permission prompt.
Public Class StartTests

    <Fact>
    Public Sub EachManifestVersionStartsItsApp()
        ' Manifest versions 1 to 3 run the same script, so only the icon check depends on the
        ' version.
        For version = 1 To 3
            Using app = New NitroApp("Start v" & version, "note('script'); function startup(w) { note('startup:' + w + ':' + app.get('Name')) }" &
                                     "function load(w) { note('load:' + w) } function draw(w) { note('draw:' + w) }", version:=version).Start()
                ' The script body notes first; startup receives an empty argument, and
                ' app.get('Name') gives the app name with the " page" suffix that the window title
                ' also carries.
                Assert.Equal({"script", "draw:titleChanged", "startup::Start v" & version & " page", "load:frame", "draw:loadedFrame"}, app.Notes("draw:loadedFrame"))
                Dim w = NitroApp.Window("^Start v" & version & " page$")
                Assert.NotNull(w)
                ' Only versions 2 and 3 are expected to give the window a 32 by 32 icon.
                Assert.Equal(version >= 2, NitroApp.Xprop(w, "_NET_WM_ICON").Contains("Icon (32 x 32)"))
                Assert.True(Directory.Exists(app.SessionFolder))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub UnknownManifestVersionIsReported()
        Using app = New NitroApp("Start v9", "note('script')", version:=9).Start()
            ' Version 9 is reported through a "shock:no_manifest" dialog, and no handler notes
            ' anything after the script body.
            NitroApp.Answer("shock:no_manifest")
            Assert.Equal({"script"}, app.Notes("script"))
        End Using
    End Sub

    <Fact>
    Public Sub PermissionsAreAskedOnFirstStartOnly()
        Using app = New NitroApp("First Run App", "note('started'); app.close()", firstRun:=True).Start()
            Assert.NotNull(NitroApp.Window("^First Run App asks for these permissions:$"))
            Assert.NotNull(NitroApp.Window("^- app.*- fs$"))
            NitroApp.Answer("Permissions")
            app.Notes("started")
            Assert.True(app.Exited())
            Assert.True(File.Exists(Path.Combine(app.SessionFolder, "perm.ok")))
            File.Delete(Path.Combine(app.Folder, "out.txt"))
            ' The second start answers no prompt, so reaching "started" shows that the perm.ok
            ' file from the first run skips the permission question.
            app.Start()
            app.Notes("started")
            Assert.True(app.Exited())
        End Using
    End Sub
End Class
