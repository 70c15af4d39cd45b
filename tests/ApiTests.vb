' The page's objects, each called from a page script.
Public Class ApiTests

    ''' <summary>
    ''' The manifest lists app and fs, so system.path is refused. After permission.remove('app'),
    ''' app.get and app.setOpt are refused too. Each refusal is expected as a null result and an
    ''' error-list entry, in call order, while add and addList are only listed as deprecated.
    ''' </summary>
    <Fact>
    Public Sub PermissionGateRefusesObjectsTheManifestDoesNotList()
        ' Error notifications go off first so the refusals are only listed;
        ' ErrorsAreListedAndShown shows that an error logged with them on opens a dialog.
        Using app = New NitroApp("Gate App", "debug.setOpt('notification.error', false); note('list ' + permission.list()); note('path ' + system.path('temp'));" &
                                 "permission.remove('app'); note('get ' + app.get('applicationName')); app.setOpt('system.immersive', true); permission.add('app'); permission.addList(['app']);" &
                                 "note('errors ' + debug.getErrorList())", permissions:="""app"", ""fs""").Start()
            Dim notes = app.Notes("errors")
            Assert.Equal({"list [app,fs]", "path null", "get null",
                          "errors [perm0:sys > You need permission to access this object,perm0:app > You need permission to access this object,perm0:app > You need permission to access this object," &
                          "Depreciated > This API has been depreciated, Permissions are now placed in the manifest,Depreciated > This API has been depreciated, Permissions are now placed in the manifest]"}, notes)
            ' The refused immersive option is checked on the window itself, through the
            ' _MOTIF_WM_HINTS property that xprop prints.
            Assert.DoesNotContain("0x3, 0x3, 0x0", NitroApp.Xprop(NitroApp.Window("^Gate App page$"), "_MOTIF_WM_HINTS"))
        End Using
    End Sub

    <Fact>
    Public Sub AppInfoFollowsTheManifestAndItsChanges()
        Using app = New NitroApp("Info App", "var d = OUT.replace('out.txt', ''); note(app.get('applicationName') + ',' + app.get('applicationVersion') + ',' + app.get('runtimeVersion') + ',' + JSON.stringify(app.all()));" &
                                 "updateApp.Info('name', 'Renamed'); updateApp.Info('version', '9.9'); updateApp.Info('nitrixversion', '7.7'); updateApp.Info('icon', d + 'icon.ico');" &
                                 "note(app.get('applicationName') + ',' + app.get('applicationVersion') + ',' + app.get('runtimeVersion')); updateApp.Info('homepage', d + 'page2.html')", version:=1)
            ' The icon is copied before Start because the script sets it as the icon at once; d is
            ' OUT with out.txt cut off, that is, the app folder.
            File.Copy(Path.Combine(NitroApp.Root, "tests", "icon.ico"), Path.Combine(app.Folder, "icon.ico"))
            ' Its title, second, is the window name the icon check waits for, so the check runs
            ' after the homepage change.
            app.Page("page2.html", "second", "note('page2')")
            app.Start()
            Dim notes = app.Notes("page2")
            Assert.Equal({"Info App,1.2.3,1.0.0.6,{""name"":""Info App"",""NitixVersion"":""1.0.0.6"",""version"":""1.2.3"",""currentUser"":""" & Environment.UserName & """}",
                          "Renamed,9.9,7.7", "page2"}, notes)
            Assert.Contains("Icon (32 x 32)", NitroApp.Xprop(NitroApp.Window("^second$"), "_NET_WM_ICON"))
        End Using
    End Sub

    ''' <summary>
    ''' writeFile with false writes afresh and with true appends, so one then two reads onetwo.
    ''' renameFile takes a bare name and keeps the file in its folder.
    ''' </summary>
    <Fact>
    Public Sub FilesChangeAsAsked()
        Using app = New NitroApp("Files App", "var d = OUT.replace('out.txt', ''); fs.createFile(d + 'a.txt'); fs.writeFile(d + 'a.txt', 'one', false); fs.writeFile(d + 'a.txt', 'two', true);" &
                                 "note(fs.readFile(d + 'a.txt') + ' ' + fs.checkFile(d + 'a.txt') + ' ' + fs.checkFile(d + 'none.txt'));" &
                                 "fs.createFile(d + 'b.txt'); fs.moveFile(d + 'b.txt', d + 'c.txt'); fs.renameFile(d + 'c.txt', 'd.txt'); fs.createFile(d + 'e.txt'); fs.deleteFile(d + 'e.txt'); note('done')").Start()
            Assert.Equal({"onetwo true false", "done"}, app.Notes("done"))
            Assert.Equal("onetwo", File.ReadAllText(Path.Combine(app.Folder, "a.txt")))
            Assert.Equal({False, False, True, False}, {"b.txt", "c.txt", "d.txt", "e.txt"}.Select(Function(f) File.Exists(Path.Combine(app.Folder, f))))
        End Using
    End Sub

    ''' <summary>
    ''' fileSync of f1 is expected to give only the file x.txt, not the folder in; browseDir gives
    ''' what its dialog chose.
    ''' </summary>
    <Fact>
    Public Sub FoldersChangeAsAsked()
        Using app = New NitroApp("Folders App", "var d = OUT.replace('out.txt', ''); fs.createFolder(d + 'f1/in'); fs.createFile(d + 'f1/x.txt'); note(fs.checkFolder(d + 'f1') + ' ' + fs.checkFolder(d + 'none'));" &
                                 "note(fs.fileSync(d + 'f1').join('|')); fs.moveFolder(d + 'f1/in', d + 'f2'); fs.renameFolder(d + 'f2', 'f3'); fs.createFolder(d + 'f4'); fs.deleteFolder(d + 'f4');" &
                                 "note('chosen ' + fs.browseDir())").Start()
            ' These keys are expected to land on the user's home folder, which the third note must
            ' name.
            NitroApp.Answer("Browse For Folder", keys:="Tab Down Down Return")
            Dim notes = app.Notes("chosen")
            Assert.Equal({"true false", Path.Combine(app.Folder, "f1", "x.txt")}, notes.Take(2))
            Assert.Equal("chosen " & Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), notes(2))
            Assert.Equal({False, False, True, False}, {"f1/in", "f2", "f3", "f4"}.Select(Function(f) Directory.Exists(Path.Combine(app.Folder, f))))
        End Using
    End Sub

    <Fact>
    Public Sub ProcessesRunAndPathsAreGiven()
        ' fs stays listed because note writes through fs.writeFile; without system, system.path
        ' gives null, as in the gate test.
        Using app = New NitroApp("Process App", "var pid = system.run('sleep', '60'); note('pid ' + pid); note('killed ' + system.killProcess(pid)); system.execute('echo from cmd > ' + OUT + '.cmd');" &
                                 "note(['temp', 'root', 'launch', 'runtime_path', 'nothing'].map(function (n) { return system.path(n) }).join('|'))", permissions:="""fs"", ""system""").Start()
            ' This waits for the paths line, the one expected to start with /, as the temp path
            ' does here.
            Dim notes = app.Notes("/")
            Dim pid = Integer.Parse(notes(0).Substring(4))
            Assert.Equal("killed true", notes(1))
            ' GetProcessById throws ArgumentException when no process has that id, so this passes
            ' only once the killed sleep has ended.
            Assert.Throws(Of ArgumentException)(Sub() Process.GetProcessById(pid).WaitForExit())
            ' The expected paths, in order, are: temp without its trailing slash, the session
            ' folder, the app folder, the folder of NitroJS.exe, and ! for an unknown name.
            Assert.Equal(String.Join("|", Path.GetTempPath().TrimEnd("/"c), app.SessionFolder, app.Folder, NitroApp.ExeFolder, "!"), notes(2))
            ' The file exists only because execute's redirection ran, so cat reads the echoed text
            ' back.
            Assert.Equal("from cmd", NitroApp.Run("cat", Path.Combine(app.Folder, "out.txt.cmd")))
        End Using
    End Sub

    <Fact>
    Public Sub StorageKeysIgnoreCase()
        ' Keys ignore case: COLOUR and colour both fetch Colour, a missing key gives null, and
        ' storing colour replaces it.
        Using app = New NitroApp("Storage App", "storage.store('Colour', 'blue'); note(storage.fetch('COLOUR') + ' ' + storage.fetch('colour') + ' ' + storage.fetch('size')); storage.store('colour', 'red'); note('again ' + storage.fetch('Colour'))", permissions:="""fs"", ""storage""").Start()
            Assert.Equal({"blue blue null", "again red"}, app.Notes("again"))
        End Using
    End Sub

    <Fact>
    Public Sub ErrorsAreListedAndShown()
        ' E1 is logged with notifications on, so its dialog must be answered; E2, logged after
        ' they are off, is only listed.
        Using app = New NitroApp("Errors App", "debug.logError('E1', 'first'); debug.setOpt('notification.error', false); debug.logError('E2', 'second'); note(debug.getErrorList())").Start()
            NitroApp.Answer("E1")
            Assert.Equal({"[E1 > first,E2 > second]"}, app.Notes("["))
        End Using
    End Sub

    <Fact>
    Public Sub DeferredCodeRunsAfterThePageScript()
        ' Deferred code runs after the page script in queue order, and code queued from deferred
        ' code runs after code queued earlier, so the order is script, deferred, second, nested.
        Using app = New NitroApp("Deferred App", "react.call(function () { note('deferred ' + document.title); react.call(function () { note('nested') }) }); react.call(function () { note('second') }); note('script')").Start()
            Assert.Equal({"script", "deferred Deferred App page", "second", "nested"}, app.Notes("nested"))
        End Using
    End Sub

    <Fact>
    Public Sub PageIsBuiltFromScript()
        ' identify sets or clears an orange outline in the style, addSource adds a stylesheet link
        ' or a script to the head and nothing for other kinds, and addRaw appends to the body.
        Using app = New NitroApp("Layout App", "note(UI.search('#box').id + ' ' + UI.search('.c').length + ' ' + UI.createNew('span', 'n1').id);" &
                                 "UI.identify('box', true); note(document.getElementById('box').getAttribute('style')); UI.identify('box', false);" &
                                 "UI.addSource('link', 'a.css'); UI.addSource('script', 'b.js'); UI.addSource('other', 'c'); UI.addRaw('p', 'raw');" &
                                 "note(document.head.innerHTML + document.getElementById('box').getAttribute('style') + document.body.lastChild.outerHTML);" &
                                 "UI.createLayout(); react.call(function () { note(document.documentElement.innerHTML) }); UI.clear()").Start()
            ' The last note is taken by deferred code after UI.clear has run, so it finds an empty
            ' head and body.
            Assert.Equal({"box 1 n1", "outline: 2px solid rgba(255, 165, 0, 1)",
                          "<title>Layout App page</title><link rel=""stylesheet"" type=""text/css"" href=""a.css"" media=""all""><script src=""b.js""></script>outline: none<p>raw</p>",
                          "<head></head><body></body>"}, app.Notes("<head>"))
            ' Waits up to 30 seconds until no window bears the page's title.
            Assert.True(NitroApp.Gone("^Layout App page$"))
        End Using
    End Sub
End Class
