' The window, the dialogs and the options, from a page script.
Public Class WindowTests

    <Fact>
    Public Sub WindowIsControlledFromThePage()
        ' The window state checks below run under openbox, which gets a second to start and is
        ' killed after the app is disposed.
        Dim wm = Process.Start("openbox")
        Threading.Thread.Sleep(1000)
        ' The pointer is placed here so that app.getCursor() in the page has a known answer,
        ' 123,234.
        NitroApp.Xdotool("mousemove 123 234")
        ' On the first startup the script creates OUT.flag and restarts, so every note asserted
        ' below comes from the second run.
        Using app = New NitroApp("Window App", "function size() { return JSON.stringify(app.getPos()) + JSON.stringify(app.getSize()) }" &
                                 "function startup() { if (!fs.checkFile(OUT + '.flag')) { fs.createFile(OUT + '.flag'); app.restart(); return }" &
                                 "app.setPos(50, 60); app.setSize(400, 300); note(size()); var c = app.getCursor(); note(c.x + ',' + c.y); app.showBorder(false);" &
                                 "react.call(function () { app.maximize() });" &
                                 "react.call(function () { note(JSON.stringify(app.getSize())); app.minimize(); note('minimized') }) }").Start()
            ' The third note is the size read after maximize, taken in a later react.call than the
            ' maximize itself.
            Assert.Equal({"{""x"":50,""y"":60}{""width"":400,""height"":300}", "123,234", "{""width"":1024,""height"":768}", "minimized"}, app.Notes("minimized"))
            Assert.True(app.Exited())
            Dim w = NitroApp.Window("^Window App page$")
            ' The hidden state is polled with Eventually, as minimize is the last step and may
            ' land after the notes are read.
            Assert.True(NitroApp.Eventually(Function() NitroApp.Xprop(w, "_NET_WM_STATE").Contains("_NET_WM_STATE_HIDDEN")))
            ' This hints value follows showBorder(false); the options test expects the same value
            ' under system.immersive.
            Assert.Contains("0x3, 0x3, 0x0", NitroApp.Xprop(w, "_MOTIF_WM_HINTS"))
        End Using
        wm.Kill()
    End Sub

    <Fact>
    Public Sub DialogsAreAnsweredAsAUserAnswersThem()
        Using app = New NitroApp("Dialog App", "note('input ' + app.userInput('Your name?', 'Ask')); alert('hello'); note('confirm ' + confirm('Sure?'))").Start()
            ' The input dialog titled Ask gets the text Ada; the alert and the confirm both carry
            ' the app name as title and are answered in that order, and the alert adds no note.
            NitroApp.Answer("Ask", "Ada")
            NitroApp.Answer("Dialog App")
            NitroApp.Answer("Dialog App")
            Assert.Equal({"input Ada", "confirm true"}, app.Notes("confirm"))
        End Using
    End Sub

    <Fact>
    Public Sub OptionsChangeStyleWindowAndErrors()
        Dim shell = "function bindShell() { note('bindShell') }"
        ' Without OUT.again, error notifications are turned off before E7 is logged, style is
        ' switched on and the homepage is pointed at page2.html beside OUT; with that file,
        ' immersive mode is turned back off.
        Using app = New NitroApp("Options App", shell & "; app.setOpt('system.immersive', true); if (fs.checkFile(OUT + '.again')) { app.setOpt('system.immersive', false); note('back') } else {" &
                                 "debug.setOpt('notification.error', false); debug.logError('E7', 'quiet'); app.setOpt('system.style', true); updateApp.Info('homepage', OUT.replace('out.txt', 'page2.html')) }")
            ' The second page reports whether four style and shell elements exist, and all four
            ' are expected to be true.
            app.Page("page2.html", "second", shell & "; function startup() { note(['mtrl_Style', 'sys_Style', 'sys_Shell', 'pff_prefix'].map(function (id) { return !!document.getElementById(id) }).join()) }")
            app.Start()
            Assert.Contains("true,true,true,true", app.Notes("true"))
            Assert.Contains("bindShell", app.Notes("bindShell"))
            Assert.Contains("0x3, 0x3, 0x0", NitroApp.Xprop(NitroApp.Window("^second$"), "_MOTIF_WM_HINTS"))
            ' The .again flag makes the next start take the other branch, which notes "back" and
            ' leaves the main window without the immersive hints.
            File.Create(Path.Combine(app.Folder, "out.txt.again")).Close()
            app.Start().Notes("back")
            Assert.DoesNotContain("0x3, 0x3, 0x0", NitroApp.Xprop(NitroApp.Window("^Options App page$"), "_MOTIF_WM_HINTS"))
        End Using
    End Sub
End Class
