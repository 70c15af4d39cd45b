Imports System.IO
Imports System.Net
Imports Awesomium.Core
Imports Awesomium.Windows.Forms
Imports System.Threading

''' <summary>
''' Hosts one web view inside a Windows Forms form: it reads an application manifest, creates a
''' browser session named after the app, fills the form with the view, publishes native objects such
''' as app, fs, net and system as page globals, and runs two background loops that pass queued
''' scripts and event calls to the page on the UI thread.
''' </summary>
Public Class Nitrix
    'Webbase and system elements
    Private manifestPath As String
    Private manifestFolder As String
    ''' <summary>
    ''' Returned to the page by app.all under the key "NitixVersion", and used as the starting value
    ''' of runtimeVersion.
    ''' </summary>
    Public Const NitrixVersion As String = "1.0.0.6"
    ''' <summary>
    ''' The single web view this class drives; WithEvents lets the Handles clause on
    ''' NiBase_ShowJavascriptDialog attach that handler, while the other event handlers are added in
    ''' attachNitrix.
    ''' </summary>
    WithEvents NiBase As WebControl = New WebControl
    ''' <summary>
    ''' Assigned only as the last step of attachNitrix; the window APIs and isMainFormDead read it.
    ''' </summary>
    Dim myForm As Form1

    'Variables to store application data
    Dim AppName As String = "NitroX"
    Dim AppVersion As String = "1.0.0.0"
    Dim runtimeVersion As String = NitrixVersion
    Dim homepage As String = ""
    Dim iconpath As String = ""
    ''' <summary>
    ''' Fed into WebPreferences.EnableGPUAcceleration; only a version 3 manifest can change it from
    ''' True.
    ''' </summary>
    Dim gpuacc As Boolean = True
    ''' <summary>
    ''' Session folder path, set in attachNitrix; it holds the perm.ok marker and is what
    ''' system.path("root") returns.
    ''' </summary>
    Dim extfolder As String = ""
    ''' <summary>
    ''' Checked on every DocumentReady event to decide whether the shared stylesheets and shell
    ''' script are injected; app.setOpt("system.style", ...) changes it.
    ''' </summary>
    Dim useSystemStyles As Boolean = False
    ''' <summary>
    ''' When True, LogError also shows a message box; debug.setOpt("notification.error", ...)
    ''' switches it.
    ''' </summary>
    Dim usenotificationerror As Boolean = True

    'Connection information
    Dim connectionMade As Boolean = False
    ''' <summary>
    ''' Permission names taken from the manifest; each guarded bridge method checks for one exact
    ''' string here: "app", "fs", "system", "net" or "storage".
    ''' </summary>
    Dim permissions As New List(Of String)

    ''' <summary>
    ''' Background thread running worktl, which passes queued events to the page; IsBackground means
    ''' it does not keep the process alive.
    ''' </summary>
    Public workThread As Thread
    ''' <summary>
    ''' Background thread running tasktl, which runs queued script strings in the page.
    ''' </summary>
    Public taskThread As Thread

    'List of errors
    Dim errlist As New List(Of String)

    'Temp Storage
    Public isolatedTempStorage As New List(Of KeyValuePair(Of String, String))

    ''' <summary>
    ''' First-in, first-out queue of (function name, argument) pairs filled by dispatchEvent and
    ''' drained one entry per pass by worktl.
    ''' </summary>
    Dim workList As New List(Of KeyValuePair(Of String, String))
    Dim workSleeper As Integer = 0
    ''' <summary>
    ''' Raised by dispatchEvent while it appends; worktl waits for it to fall before removing the
    ''' head entry.
    ''' </summary>
    Dim workerActive As Boolean = False

    ''' <summary>
    ''' First-in, first-out queue of script strings filled by dispatchJob and drained one entry per
    ''' pass by tasktl.
    ''' </summary>
    Dim taskList As New List(Of String)
    Dim taskSleeper As Integer = 0
    ''' <summary>
    ''' Raised by dispatchJob while it appends; tasktl waits for it to fall before removing the head
    ''' job.
    ''' </summary>
    Dim taskerActive As Boolean = False

    ''' <summary>
    ''' Only records where the manifest is; reading it waits for attachNitrix. The WebCore is
    ''' process-wide, so only the first instance's WebConfig, with its remote debugging port, takes
    ''' effect.
    ''' </summary>
    Public Sub New(ByVal manifestfilepath As String)
        Me.manifestPath = manifestfilepath
        Me.manifestFolder = Path.GetDirectoryName(manifestfilepath)
        If WebCore.IsInitialized = False Then
            WebCore.Initialize(New WebConfig With {.RemoteDebuggingPort = 9337})

        End If
    End Sub

    ''' <summary>
    ''' Order matters: getInfo must run before the preferences (gpuacc) and the session (AppName);
    ''' the session sets extfolder, which checkpermissions and savePermissionOK read; bindAll needs
    ''' the view placed on the form. A second call returns False without doing anything.
    ''' </summary>
    Public Function attachNitrix(f As Form) As Boolean
        If connectionMade = True Then Return False
        'Load Information
        getInfo()
        'set web prefrences
        Dim p As New WebPreferences With {.CanScriptsAccessClipboard = True,
                    .Databases = True,
                    .EnableGPUAcceleration = gpuacc,
                    .JavascriptViewChangeSource = True,
                    .JavascriptViewEvents = True,
                    .JavascriptViewExecute = True,
                    .WebGL = True,
                    .WebSecurity = False,
                    .CanScriptsCloseWindows = True,
                    .CanScriptsOpenWindows = False,
                    .FileAccessFromFileURL = True,
                    .UniversalAccessFromFileURL = True}
        ' The session folder is named after the app; if creating it throws, for example because
        ' the name has characters not allowed in a file name, the retry strips them, so "My:App"
        ' gives "MyApp_session".
        Try
            Me.NiBase.WebSession = WebCore.CreateWebSession(Application.StartupPath & "/" & Me.AppName & "_session", p)
            extfolder = Application.StartupPath & "/" & Me.AppName & "_session"
        Catch ex As Exception
            Dim nName = AppName
            For Each c In Path.GetInvalidFileNameChars()
                nName = nName.Replace(c, "")
            Next
            Me.NiBase.WebSession = WebCore.CreateWebSession(Application.StartupPath & "/" & nName & "_session", p)
            extfolder = Application.StartupPath & "/" & nName & "_session"
        End Try

        'Check permissions
        checkpermissions()


        'Create Webbase
        f.Controls.Add(NiBase)
        NiBase.Visible = True
        NiBase.Dock = DockStyle.Fill
        NiBase.Show()

        'Bind Globals
        bindAll()
        ' Writing the marker after the consent dialog has closed means later launches with the
        ' same session folder skip the dialog.
        savePermissionOK()

        'Redirect home
        If homepage <> "" Then Me.NiBase.Source = New Uri(IIf(homepage.StartsWith("*"), homepage.Replace("*", manifestFolder), homepage).ToString)
        'Load Icon
        Try
            ' A leading "*" becomes the manifest folder; the file is loaded as a bitmap and turned
            ' into an icon handle. Any failure, such as an empty path from a manifest without an
            ' icon or a missing file, is swallowed and the form keeps its current icon.
            f.Icon = Drawing.Icon.FromHandle(DirectCast(Image.FromFile(IIf(iconpath.StartsWith("*"), iconpath.Replace("*", manifestFolder), iconpath).ToString), Bitmap).GetHicon())

        Catch ex As Exception

        End Try
        'Add events
        AddHandler NiBase.DocumentReady, Sub(Sender As Object, e As DocumentReadyEventArgs)
                                             ' With system styles on, four resources are injected
                                             ' on each DocumentReady; each script first checks for
                                             ' its element id, so repeated events do not add
                                             ' duplicates.
                                             If useSystemStyles = True Then
                                                 NiBase.ExecuteJavascript("var cssId = 'mtrl_Style'; if (!document.getElementById(cssId)){var head  = document.getElementsByTagName('head')[0];var link = document.createElement('link'); link.id = cssId; link.rel = 'stylesheet'; link.type = 'text/css'; link.href = 'https://fonts.googleapis.com/icon?family=Material+Icons'; link.media = 'all'; head.appendChild(link)}")
                                                 NiBase.ExecuteJavascript("var cssId = 'sys_Style'; if (!document.getElementById(cssId)){var head  = document.getElementsByTagName('head')[0];var link = document.createElement('link'); link.id = cssId; link.rel = 'stylesheet'; link.type = 'text/css'; link.href = 'https://static.example/Nitro-System/master/dsys.css'; link.media = 'all'; head.appendChild(link)}")
                                                 NiBase.ExecuteJavascript("var jsId = 'sys_Shell'; if (!document.getElementById(jsId)){var head  = document.getElementsByTagName('head')[0];var link = document.createElement('script'); link.id = jsId; link.src = 'https://static.example/Nitro-System/master/dsyshell.js'; head.appendChild(link)}")
                                                 NiBase.ExecuteJavascript("var jsId = 'pff_prefix'; if (!document.getElementById(jsId)){var head  = document.getElementsByTagName('head')[0];var link = document.createElement('script'); link.id = jsId; link.src = 'https://cdnjs.cloudflare.com/ajax/libs/prefixfree/1.0.7/prefixfree.min.js'; head.appendChild(link)}")

                                             End If
                                             ' Once the document is fully loaded, the prefix
                                             ' script is injected even when system styles are off;
                                             ' it uses the same id guard, so it is added at most
                                             ' once per page.
                                             If e.ReadyState = DocumentReadyState.Loaded Then
                                                 NiBase.ExecuteJavascript("var jsId = 'pff_prefix'; if (!document.getElementById(jsId)){var head  = document.getElementsByTagName('head')[0];var link = document.createElement('script'); link.id = jsId; link.src = 'https://cdnjs.cloudflare.com/ajax/libs/prefixfree/1.0.7/prefixfree.min.js'; head.appendChild(link)}")
                                             End If
                                             ' Queues a startup('') call, which worktl runs in the
                                             ' page once the document reports ready.
                                             Me.dispatchEvent("startup", "")
                                         End Sub
        AddHandler NiBase.TitleChanged, Sub(ByVal Sender As Object, ByVal e As TitleChangedEventArgs)
                                            ' The form caption mirrors the page title, which is
                                            ' also what app.get("Name") returns.
                                            f.Text = e.Title
                                            Me.dispatchEvent("draw", "titleChanged")
                                        End Sub
        ' Each completed frame queues load('frame') and then draw('loadedFrame'); worktl calls
        ' these names as global functions in the page in that order.
        AddHandler NiBase.LoadingFrameComplete, Sub(sender As Object, e As FrameEventArgs)
                                                    Me.dispatchEvent("load", "frame")
                                                    Me.dispatchEvent("draw", "loadedFrame")
                                                End Sub
        ' Lets the page learn through renderProcessCreated('') that a new render process has
        ' started.
        AddHandler NiBase.ProcessCreated, Sub(sender As Object, e As WebViewEventArgs)
                                              Me.dispatchEvent("renderProcessCreated", "")
                                          End Sub


        'start workers
        workThread = New Thread(AddressOf worktl)
        workThread.IsBackground = True
        workThread.Start()
        taskThread = New Thread(AddressOf tasktl)
        taskThread.IsBackground = True
        taskThread.Start()
        ' myForm is assigned after the threads start; if a loop polls before that, isMainFormDead
        ' hits Nothing, its catch returns False, and the loop keeps running.
        connectionMade = True
        Me.myForm = f
    End Function

    ''' <summary>
    ''' Writes an empty marker file in the session folder; Close releases the handle File.Create
    ''' leaves open, so the file is not held locked.
    ''' </summary>
    Private Sub savePermissionOK()
        If File.Exists(extfolder & "/perm.ok") = False Then
            File.Create(extfolder & "/perm.ok").Close()
        End If
    End Sub

    ''' <summary>
    ''' Shows the consent dialog only when the manifest asked for permissions and the session folder
    ''' has no marker yet. For ["fs","net"] the first label reads "- fs", a new line, then "- net".
    ''' ShowDialog is modal, so attachNitrix waits until it closes.
    ''' </summary>
    Private Sub checkpermissions()
        If permissions.Count() > 0 Then
            If File.Exists(extfolder & "/perm.ok") = False Then
                Dim p As New permx()
                p.Label1.Text = "- " & String.Join("" & vbNewLine & "- ", permissions.ToArray())
                p.Label2.Text = p.Label2.Text.Replace("{app}", AppName)
                p.ShowDialog()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole manifest and copies the chosen values into fields only at the end; a missing
    ''' required property or a bad cast throws out of here and out of attachNitrix.
    ''' </summary>
    Private Sub getInfo()
        Dim infostream As New StreamReader(manifestPath)
        Dim InfoString = infostream.ReadToEnd
        infostream.Close()

        ' Before parsing, tabs and line breaks are removed and ",'x':'x'," is put in front of
        ' every closing brace, so {"a":1} becomes {"a":1,'x':'x',}; braces inside string values
        ' are rewritten as well.
        Dim ManifestObj As New jsonMaester(InfoString.Replace(vbTab, "").Replace(vbNewLine, "").Replace("}", ",'x':'x',}").Replace(vbCr, "").Replace(vbLf, ""))
        'set properties
        Dim mversion = "2.0.0"
        Dim appgpuacc = True
        ' application.name is read before the version switch, so every manifest version must
        ' provide it.
        Dim appnm = DirectCast(ManifestObj.GetProperty("application").Value, jsonMaester).GetProperty("name").Value.ToString
        Dim appver As String = "1.0.0.0"
        Dim appico As String = ""
        Dim apphome As String = "*/index.html"
        Dim apppass As String = ""


        ' application.permissions must be an enumerable array for every manifest version; each
        ' entry goes through accessGateAdd, which keeps duplicates.
        For Each perm As JSONValue In DirectCast(DirectCast(ManifestObj.GetProperty("application").Value, jsonMaester).GetProperty("permissions").Value, IEnumerable)
            Me.accessGateAdd(perm.Value.ToString())
        Next

        ' Each higher version reads more: 1 reads version and homepage, 2 adds icon, 3 adds
        ' runtime.gpu_acceleration and runtime.version. A value that is not an integer throws
        ' here, while an unknown integer only logs an error.
        Select Case Int32.Parse(ManifestObj.GetProperty("manifest_version").Value.ToString)
            Case 1
                appver = DirectCast(ManifestObj.GetProperty("application").Value, jsonMaester).GetProperty("version").Value.ToString
                apphome = DirectCast(ManifestObj.GetProperty("application").Value, jsonMaester).GetProperty("homepage").Value.ToString

            Case 2
                appver = DirectCast(ManifestObj.GetProperty("application").Value, jsonMaester).GetProperty("version").Value.ToString
                apphome = DirectCast(ManifestObj.GetProperty("application").Value, jsonMaester).GetProperty("homepage").Value.ToString
                appico = DirectCast(ManifestObj.GetProperty("application").Value, jsonMaester).GetProperty("icon").Value.ToString 'required manifest 2.0
            Case 3
                appver = DirectCast(ManifestObj.GetProperty("application").Value, jsonMaester).GetProperty("version").Value.ToString
                apphome = DirectCast(ManifestObj.GetProperty("application").Value, jsonMaester).GetProperty("homepage").Value.ToString
                appico = DirectCast(ManifestObj.GetProperty("application").Value, jsonMaester).GetProperty("icon").Value.ToString 'required manifest 2.0
                appgpuacc = Boolean.Parse(DirectCast(ManifestObj.GetProperty("runtime").Value, jsonMaester).GetProperty("gpu_acceleration").Value.ToString)
                mversion = DirectCast(ManifestObj.GetProperty("runtime").Value, jsonMaester).GetProperty("version").Value.ToString

            Case Else
                ' After this error the defaults stay in place, but the name and permissions
                ' already read are still applied.
                LogError("shock:no_manifest", "Failed to load manifest from version specified!")
        End Select

        ' Values are assigned only once all parsing above has succeeded, so a throw leaves the
        ' earlier field values untouched.
        AppVersion = appver
        AppName = appnm
        homepage = apphome
        iconpath = appico
        gpuacc = appgpuacc
    End Sub

    Public Sub relinkHomepage()
        If NiBase.Source.ToString.ToLower <> "file:///" & IIf(homepage.Contains("*"), homepage.Replace("*", manifestFolder), homepage).ToString.ToLower.Replace("\", "/") And homepage <> Nothing Then
            Me.NiBase.Source = New Uri(IIf(homepage.Contains("*"), homepage.Replace("*", manifestFolder), homepage).ToString)
        End If
    End Sub

    ''' <summary>
    ''' Binds one handler on obj and returns the same obj, so several calls can be chained.
    ''' </summary>
    Public Function bindObject(ByVal obj As JSObject, ByVal method As String, ByVal h As JavascriptMethodHandler) As JSObject
        obj.Bind(method, h)
        Return obj
    End Function

    ''' <summary>
    ''' An exact, case-sensitive match against the manifest list, so "FS" does not grant "fs".
    ''' </summary>
    Public Function permissionGrantedFor(ByVal accessName As String) As Boolean
        Return permissions.Contains(accessName)
    End Function

    ''' <summary>
    ''' Stores "code &gt; description" for debug.getErrorList. The message box uses the code as its
    ''' title and blocks the calling thread until dismissed.
    ''' </summary>
    Public Sub LogError(ByVal err As String, ByVal desc As String)
        errlist.Add(err & " > " & desc)
        If usenotificationerror = True Then
            MsgBox(desc, MsgBoxStyle.OkOnly, err)
        End If

    End Sub

    ''' <summary>
    ''' Does nothing if the view is not live yet. Each global is created, bound and disposed by its
    ''' Using block. The app, fs, system, net and storage methods check their permission first; the
    ''' permission, updateApp, debug, react and UI methods run without a permission check.
    ''' </summary>
    Public Sub bindAll()
        If NiBase.IsLive = False Then
            Return
        End If
        'start binding
        Using appObject = CType(NiBase.CreateGlobalJavascriptObject("app"), JSObject)
            appObject.Bind("get", AddressOf app_get)
            appObject.Bind("close", AddressOf app_close)
            appObject.Bind("restart", AddressOf app_restart)
            appObject.Bind("maximize", AddressOf app_maximize)
            appObject.Bind("minimize", AddressOf app_minimize)
            appObject.Bind("normal", AddressOf app_normal)
            appObject.Bind("showBorder", AddressOf app_border)
            appObject.Bind("all", AddressOf app_getAll)
            appObject.Bind("getPos", AddressOf app_currentpos)
            appObject.Bind("getCursor", AddressOf app_getCursor)
            appObject.BindAsync("setPos", AddressOf app_setpos)
            appObject.BindAsync("setSize", AddressOf app_setsize)
            appObject.Bind("getSize", AddressOf app_currentsize)
            appObject.BindAsync("setminsize", AddressOf app_setminsize)
            appObject.BindAsync("setmaxsize", AddressOf app_setmaxsize)
            appObject.Bind("userInput", AddressOf app_userinput)
            appObject.Bind("setOpt", AddressOf app_setOpt)
        End Using

        Using permObject = CType(NiBase.CreateGlobalJavascriptObject("permission"), JSObject)
            permObject.Bind("add", AddressOf perm_add)
            permObject.Bind("list", AddressOf perm_list)
            permObject.Bind("remove", AddressOf perm_remove)
            permObject.Bind("addList", AddressOf perm_addMulti)
        End Using

        Using sysObject = CType(NiBase.CreateGlobalJavascriptObject("system"), JSObject)
            sysObject.Bind("run", AddressOf sys_run)
            sysObject.Bind("killProcess", AddressOf sys_killproc)
            sysObject.Bind("path", AddressOf sys_path)
            sysObject.BindAsync("execute", AddressOf sys_exec)
        End Using

        Using netObject = CType(NiBase.CreateGlobalJavascriptObject("net"), JSObject)
            netObject.BindAsync("downloadFile", AddressOf net_downloadFile)
            netObject.BindAsync("secureDownloadFile", AddressOf net_SdownloadFile)
            netObject.BindAsync("uploadFile", AddressOf net_uploadFile)
            netObject.BindAsync("uploadFileFTP", AddressOf net_FTPUpload)
            netObject.Bind("ping", AddressOf net_ping)
            netObject.Bind("online", AddressOf net_available)
        End Using

        Using fsObject = CType(NiBase.CreateGlobalJavascriptObject("fs"), JSObject)
            fsObject.Bind("createFile", AddressOf fs_create)
            fsObject.BindAsync("writeFile", AddressOf fs_write)
            fsObject.Bind("readFile", AddressOf fs_read)
            fsObject.Bind("deleteFile", AddressOf fs_delete)
            fsObject.Bind("checkFile", AddressOf fs_check)
            fsObject.Bind("checkFolder", AddressOf fs_checkFolder)
            fsObject.Bind("deleteFolder", AddressOf fs_dirDelete)
            fsObject.Bind("moveFile", AddressOf fs_move)
            fsObject.Bind("renameFile", AddressOf fs_rename)
            fsObject.Bind("moveFolder", AddressOf fs_dirMove)
            fsObject.Bind("renameFolder", AddressOf fs_dirRename)
            fsObject.Bind("createFolder", AddressOf fs_dirCreate)
            fsObject.Bind("fileSync", AddressOf fs_fileSync)
            fsObject.Bind("browseDir", AddressOf fs_browseDir)
        End Using

        Using tempStorage = CType(NiBase.CreateGlobalJavascriptObject("storage"), JSObject)
            tempStorage.Bind("store", AddressOf storage_store)
            tempStorage.Bind("fetch", AddressOf storage_fetch)
        End Using

        Using AppInfo = CType(NiBase.CreateGlobalJavascriptObject("updateApp"), JSObject)
            AppInfo.Bind("Info", AddressOf receiveManifest)
        End Using

        Using DebugObj = CType(NiBase.CreateGlobalJavascriptObject("debug"), JSObject)
            DebugObj.Bind("getErrorList", AddressOf geterr)
            DebugObj.Bind("logError", AddressOf logErrorX)
            DebugObj.Bind("setOpt", AddressOf debug_setOpt)
        End Using

        Using ReactObj = CType(NiBase.CreateGlobalJavascriptObject("react"), JSObject)
            ReactObj.BindAsync("call", AddressOf react_call)
        End Using

        Using UiObj = CType(NiBase.CreateGlobalJavascriptObject("UI"), JSObject)
            UiObj.BindAsync("search", AddressOf ui_search)
            UiObj.BindAsync("createLayout", AddressOf ui_createLayout)
            UiObj.BindAsync("addSource", AddressOf ui_addSource)
            UiObj.BindAsync("addRaw", AddressOf ui_addRaw)
            UiObj.BindAsync("createNew", AddressOf ui_createNew)
            UiObj.BindAsync("identify", AddressOf ui_identify)
            UiObj.BindAsync("clear", AddressOf ui_clear)
        End Using
    End Sub

    ''' <summary>
    ''' Queued through dispatchJob instead of run here, so the navigation to a blank page happens on
    ''' the task loop's next pass.
    ''' </summary>
    Private Function ui_clear(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        dispatchJob("window.location.replace('about:blank');")
        Return JSValue.Null
    End Function

    ''' <summary>
    ''' Arguments are an element id and the text "true" or "false"; Boolean.Parse throws on anything
    ''' else. True draws a 2px orange outline around the element and false removes it.
    ''' </summary>
    Private Function ui_identify(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        Dim element = e.Arguments.ElementAt(0).ToString
        Dim bool = Boolean.Parse(e.Arguments.ElementAt(1).ToString)
        If bool = True Then
            NiBase.ExecuteJavascript("document.getElementById('" & element & "').style.outline = 'orange solid 2px';")
        Else
            NiBase.ExecuteJavascript("document.getElementById('" & element & "').style.outline = 'none';")
        End If
        Return JSValue.Null
    End Function


    ''' <summary>
    ''' Returns the new element to the caller; it gets the given tag and id but is not attached to
    ''' the document.
    ''' </summary>
    Private Function ui_createNew(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        Dim element = e.Arguments.ElementAt(0).ToString
        Dim nodeID = e.Arguments.ElementAt(1).ToString
        Return Me.NiBase.ExecuteJavascriptWithResult("var elem = document.createElement('" & element & "'); elem.id='" & nodeID & "'; elem;")
    End Function

    Private Function ui_addRaw(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        Dim type = e.Arguments.ElementAt(0).ToString
        Dim src = e.Arguments.ElementAt(1).ToString
        ' The tag and the content are placed between single quotes in the script, and the new
        ' element is appended at the end of body.
        NiBase.ExecuteJavascript("var body  = document.getElementsByTagName('body')[0];var raw = document.createElement('" & type & "'); raw.innerHTML = '" & src & "'; body.appendChild(raw)")
        Return JSValue.Null
    End Function

    ''' <summary>
    ''' "link" adds a stylesheet to head and "script" adds an external script to head; any other
    ''' type treats src as inline script code and appends it to body.
    ''' </summary>
    Private Function ui_addSource(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        Dim type = e.Arguments.ElementAt(0).ToString
        Dim src = e.Arguments.ElementAt(1).ToString
        If type = "link" Then
            NiBase.ExecuteJavascript("var head  = document.getElementsByTagName('head')[0];var link = document.createElement('link'); link.rel = 'stylesheet'; link.type = 'text/css'; link.href = '" & src & "'; link.media = 'all'; head.appendChild(link)")
        ElseIf type = "script" Then
            NiBase.ExecuteJavascript("var head  = document.getElementsByTagName('head')[0];var link = document.createElement('script'); link.src = '" & src & "'; head.appendChild(link)")
        Else
            NiBase.ExecuteJavascript("var body  = document.getElementsByTagName('body')[0];var link = document.createElement('script'); link.innerHTML = '" & src & "'; body.appendChild(link)")
        End If
        Return JSValue.Null
    End Function

    Private Function ui_createLayout(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        ' Queued so that it runs in order with other jobs; it replaces the whole document with an
        ' empty head and body.
        Me.dispatchJob("document.documentElement.innerHTML = '<head></head><body></body>';")
        Return JSValue.Null
    End Function

    ''' <summary>
    ''' A leading "." gives a class lookup with every dot removed, so ".nav.item" searches for the
    ''' class "navitem". A leading "#" is stripped for an id lookup, and text with no prefix is also
    ''' treated as an id.
    ''' </summary>
    Private Function ui_search(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        Dim element As String = e.Arguments.ElementAt(0).ToString
        If element.StartsWith(".") Then
            Dim ec = element.Replace(".", "")
            Return Me.NiBase.ExecuteJavascriptWithResult("document.getElementsByClassName('" & ec & "')")
        Else
            If element.StartsWith("#") Then
                element = element.Replace("#", "")
            End If
            Return Me.NiBase.ExecuteJavascriptWithResult("document.getElementById('" & element & "')")
        End If
    End Function

    ''' <summary>
    ''' Takes a page function and queues its body as a job: "function(){alert(1)}" becomes
    ''' "alert(1)}" after the first "{", then "alert(1)" once the last character is dropped. It
    ''' returns True before the job has run.
    ''' </summary>
    Private Function react_call(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        Dim tsk As JSObject = CType(e.Arguments.ElementAt(0), JSObject)
        Dim taskx As String = tsk.ToString()
        taskx = taskx.Substring(taskx.IndexOf("{") + 1)
        taskx = taskx.Substring(0, taskx.Length - 1)
        Me.dispatchJob(taskx)
        Return True
    End Function

    ''' <summary>
    ''' Lets the page change the app's details at run time. The method name is matched in any case
    ''' and unknown names are ignored; "homepage" and "startpage" both set the homepage and navigate
    ''' to it through relinkHomepage.
    ''' </summary>
    Function receiveManifest(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        Dim method As String = e.Arguments.ElementAt(0).ToString
        Dim value As String = e.Arguments.ElementAt(1).ToString
        Select Case method.ToLower
            Case "name"
                Me.AppName = value
            Case "version"
                Me.AppVersion = value
            Case "nitrixversion"
                Me.runtimeVersion = value
            Case "icon"
                If value <> "" Then
                    ' Loads the icon straight from the given path, with no "*" replacement; an
                    ' empty value leaves the current icon unchanged.
                    Me.myForm.Icon = New Icon(value)
                End If
            Case "homepage"
                homepage = value
                Me.relinkHomepage()
            Case "startpage"
                homepage = value
                Me.relinkHomepage()
        End Select
        Return JSValue.Null
    End Function


#Region "File System Apis"

    ''' <summary>
    ''' Returns True when File.Delete does not throw, which includes a path that did not exist;
    ''' errors such as access denied return False.
    ''' </summary>
    Public Function fs_delete(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim f = e.Arguments.ElementAt(0).ToString
            File.Delete(f)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole file as text. Any failure returns "", so a failed read looks the same as
    ''' an empty file.
    ''' </summary>
    Public Function fs_read(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim f = e.Arguments.ElementAt(0).ToString
            Dim t As New StreamReader(f)
            Dim p = t.ReadToEnd
            t.Close()
            t.Dispose()
            Return p
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Arguments are the path, the text and an append flag: "true" appends, "false" creates or
    ''' overwrites. A bad flag or an I/O error shows a message box and returns False.
    ''' </summary>
    Public Function fs_write(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim f = e.Arguments.ElementAt(0).ToString
            Dim a = Boolean.Parse(e.Arguments.ElementAt(2).ToString)

            Dim t As New StreamWriter(f, a)
            t.Write(e.Arguments.ElementAt(1).ToString)
            t.Close()
            t.Dispose()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Tests files only; a path that names a directory returns False.
    ''' </summary>
    Public Function fs_check(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim f = e.Arguments.ElementAt(0).ToString
        If File.Exists(f) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tests directories only; a path that names a file returns False.
    ''' </summary>
    Public Function fs_checkFolder(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim f = e.Arguments.ElementAt(0).ToString
        If Directory.Exists(f) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The second argument must be a bare new name in the same folder, because RenameFile rejects a
    ''' path there; any failure returns False.
    ''' </summary>
    Public Function fs_rename(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim fromName = e.Arguments.ElementAt(0).ToString
            Dim toName = e.Arguments.ElementAt(1).ToString
            Microsoft.VisualBasic.FileIO.FileSystem.RenameFile(fromName, toName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' MoveFile does not overwrite, so an existing file at the destination makes this return False.
    ''' </summary>
    Public Function fs_move(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim f = e.Arguments.ElementAt(0).ToString
            Dim t = e.Arguments.ElementAt(1).ToString
            Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(f, t)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' File.Create truncates an existing file to zero length; Close releases the handle it returns.
    ''' </summary>
    Public Function fs_create(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim f = e.Arguments.ElementAt(0).ToString
            File.Create(f).Close()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function



    ''' <summary>
    ''' CreateDirectory also makes any missing parent folders and does nothing if the folder already
    ''' exists.
    ''' </summary>
    Public Function fs_dirCreate(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim d = e.Arguments.ElementAt(0).ToString
            Directory.CreateDirectory(d)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Directory.Delete without the recursive flag throws on a folder that is not empty; that
    ''' failure is logged through LogError and returns False.
    ''' </summary>
    Public Function fs_dirDelete(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim f = e.Arguments.ElementAt(0).ToString
            Directory.Delete(f)
            Return True
        Catch ex As Exception
            LogError("DelErr", "Unable to delete dir: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' As with files, the second argument is a bare new name; failures show a message box and
    ''' return False.
    ''' </summary>
    Public Function fs_dirRename(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim fromName = e.Arguments.ElementAt(0).ToString
            Dim toName = e.Arguments.ElementAt(1).ToString
            Microsoft.VisualBasic.FileIO.FileSystem.RenameDirectory(fromName, toName)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Moves the folder with its contents; an existing target folder makes MoveDirectory throw,
    ''' which returns False after a message box.
    ''' </summary>
    Public Function fs_dirMove(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim f = e.Arguments.ElementAt(0).ToString
            Dim t = e.Arguments.ElementAt(1).ToString
            Microsoft.VisualBasic.FileIO.FileSystem.MoveDirectory(f, t)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns the full paths of the files directly in the given folder, with subfolders not
    ''' searched, as a script array; a missing folder shows a message box and returns null.
    ''' </summary>
    Public Function fs_fileSync(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim result = New List(Of JSValue)
            Dim paths = Directory.GetFiles(e.Arguments.ElementAt(0))
            For Each p In paths
                result.Add(New JSValue(p))
            Next
            Return result.ToArray
        Catch ex As Exception
            MsgBox(ex.Message)
            Return JSValue.Null
        End Try
    End Function

    ''' <summary>
    ''' Shows a modal folder picker on the calling thread; it returns the chosen path, or null when
    ''' the user cancels.
    ''' </summary>
    Public Function fs_browseDir(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("fs") = False Then
            LogError("perm0:fs", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim fbd = New FolderBrowserDialog()
        Try
            If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Return fbd.SelectedPath
            Else
                Return JSValue.Null
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return JSValue.Null
        End Try

    End Function

#End Region

#Region "System Apis"

    ''' <summary>
    ''' The keyword is matched in any case. "mycomputer" gives the drive root of the current
    ''' directory, such as "C:\"; "root" gives the session folder; "runtime_path" gives the folder
    ''' of the running assembly; an unknown keyword returns "!".
    ''' </summary>
    Public Function sys_path(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("system") = False Then
            LogError("perm0:sys", "You need permission to access this object")
            Return JSValue.Null
        End If
        Select Case e.Arguments.ElementAt(0).ToString.ToLower
            Case "appdata"
                Return My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
            Case "mydocuments"
                Return My.Computer.FileSystem.SpecialDirectories.MyDocuments
            Case "mycomputer"
                Return Path.GetPathRoot(My.Computer.FileSystem.CurrentDirectory)
            Case "desktop"
                Return My.Computer.FileSystem.SpecialDirectories.Desktop
            Case "mymusic"
                Return My.Computer.FileSystem.SpecialDirectories.MyMusic
            Case "mypictures"
                Return My.Computer.FileSystem.SpecialDirectories.MyPictures
            Case "temp"
                Return My.Computer.FileSystem.SpecialDirectories.Temp
            Case "programfiles"
                Return My.Computer.FileSystem.SpecialDirectories.ProgramFiles
            Case "root"
                Return extfolder
            Case "runtime_path"
                Return Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Case "launch"
                ' Index 0 of the command-line arguments is the executable, so this takes the
                ' folder of the first real argument and throws when the process was started
                ' without one.
                Return Path.GetDirectoryName(Environment.GetCommandLineArgs.ElementAt(1))
            Case Else
                Return "!"
        End Select

    End Function

    ''' <summary>
    ''' The id is parsed and looked up before the Try, so text that is not a number or an id with no
    ''' running process throws from here; only a failed Kill is caught and returns False.
    ''' </summary>
    Public Function sys_killproc(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("system") = False Then
            LogError("perm0:sys", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim pid As Integer = Integer.Parse(e.Arguments.ElementAt(0).ToString)
        Dim proc As Process = Process.GetProcessById(pid)
        Try
            proc.Kill()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Arguments are the file to open and its argument string; it returns the new process id.
    ''' Process.Start can return Nothing when no new process starts, in which case reading Id throws
    ''' and the catch returns null.
    ''' </summary>
    Public Function sys_run(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("system") = False Then
            LogError("perm0:sys", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim proc As New Process
        'launch file
        Try
            proc = Process.Start(e.Arguments.ElementAt(0), e.Arguments.ElementAt(1))
            Return proc.Id
        Catch ex As Exception
            MsgBox(ex.Message)
            Return JSValue.Null
        End Try


    End Function

    ''' <summary>
    ''' Passes the whole argument to cmd /c; it returns True once the shell has started, without
    ''' waiting for it to finish or reading its exit code.
    ''' </summary>
    Public Function sys_exec(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("system") = False Then
            LogError("perm0:sys", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Process.Start("cmd", "/c " & e.Arguments.ElementAt(0).ToString)
            Return True
        Catch
            Return False
        End Try


    End Function

#End Region

#Region "SysPermission Element"

    ''' <summary>
    ''' Adds without a duplicate check; only the manifest loader calls it in this class.
    ''' </summary>
    Public Sub accessGateAdd(ByVal permission As String)
        permissions.Add(permission)
    End Sub

    ''' <summary>
    ''' Unlike accessGateAdd, skips names that are already present.
    ''' </summary>
    Public Sub accessGateAddm(ByVal permission() As JSValue)
        For Each p In permission
            If permissions.Contains(p.ToString) = False Then
                permissions.Add(p.ToString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Kept as a bound name so old pages still find it; it only logs a deprecation error and
    ''' changes nothing.
    ''' </summary>
    Public Function perm_add(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        LogError("Depreciated", "This API has been depreciated, Permissions are now placed in the manifest")
        Return JSValue.Null
    End Function

    ''' <summary>
    ''' Same as perm_add: it logs a deprecation error and grants nothing.
    ''' </summary>
    Public Function perm_addMulti(ByVal args() As JSValue) As JSValue
        LogError("Depreciated", "This API has been depreciated, Permissions are now placed in the manifest")
        Return JSValue.Null
    End Function

    Public Function perm_list(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        ' The names are not quoted, so two permissions give the text "[fs,net]".
        Return "[" & String.Join(",", permissions.ToArray()) & "]"
    End Function

    ''' <summary>
    ''' Removes one matching entry for the rest of this session; the manifest and the perm.ok marker
    ''' are not touched.
    ''' </summary>
    Public Function perm_remove(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        permissions.Remove(e.Arguments.ElementAt(0))
        Return JSValue.Null
    End Function

#End Region


#Region "Window Functions"
    ''' <summary>
    ''' Arguments are an axis ("width" or "height") and a value; only that side of MinimumSize
    ''' changes, so 200x100 with ("width", 300) becomes 300x100. Any other axis changes nothing but
    ''' still returns True.
    ''' </summary>
    Public Function app_setminsize(ByVal args() As JSValue) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim axis As String = args.ElementAt(0)
        Dim v As Integer = args.ElementAt(1)
        Select Case axis
            Case "width"
                Me.myForm.MinimumSize = New Size(v, Me.myForm.MinimumSize.Height)
            Case "height"
                Me.myForm.MinimumSize = New Size(Me.myForm.MinimumSize.Width, v)
            Case Else

        End Select

        Return True
    End Function

    ''' <summary>
    ''' Works like app_setminsize on MaximumSize; in Windows Forms a 0 in either side of MaximumSize
    ''' means that side has no limit.
    ''' </summary>
    Public Function app_setmaxsize(ByVal args() As JSValue) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim axis As String = args.ElementAt(0)
        Dim v As Integer = args.ElementAt(1)
        Select Case axis
            Case "width"
                Me.myForm.MaximumSize = New Size(v, Me.myForm.MaximumSize.Height)
            Case "height"
                Me.myForm.MaximumSize = New Size(Me.myForm.MaximumSize.Width, v)
            Case Else

        End Select
        Return True
    End Function

    ''' <summary>
    ''' "true" gives a sizable border; "false" removes the border and title bar, and other text
    ''' makes Boolean.Parse throw.
    ''' </summary>
    Public Function app_border(ByVal Sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim bool As Boolean = Boolean.Parse(e.Arguments.ElementAt(0))
        If bool = True Then
            Me.myForm.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        Else
            Me.myForm.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        End If
        Return JSValue.Null
    End Function

    ''' <summary>
    ''' Reports the outer size of the form, border included, not just the area the page fills.
    ''' </summary>
    Public Function app_currentsize(ByVal Sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim result As New JSObject
        result("width") = Me.myForm.Width
        result("height") = Me.myForm.Height
        Return result
    End Function

    Public Function app_userinput(ByVal Sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim w1 As String = e.Arguments.ElementAt(0)
        Dim w2 As String = e.Arguments.ElementAt(1)
        ' The first argument is the prompt and the second the title; the modal box returns the
        ' typed text, or "" when cancelled.
        Return InputBox(w1, w2)
    End Function

    ''' <summary>
    ''' Both options store a flag and, when it is turned on, bring the form to the front and queue a
    ''' call to the page's bindShell function; unknown option names are ignored.
    ''' </summary>
    Public Function app_setOpt(ByVal Sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Select Case e.Arguments.ElementAt(0).ToString
            Case "system.style"
                Me.useSystemStyles = Boolean.Parse(e.Arguments.ElementAt(1).ToString)
                If Boolean.Parse(e.Arguments.ElementAt(1).ToString) = True Then
                    Me.myForm.Activate()
                    dispatchJob("bindShell()")
                End If
            Case "system.immersive"
                ' immersive is a member of the Form1 type that myForm is declared as.
                Me.myForm.immersive = Boolean.Parse(e.Arguments.ElementAt(1).ToString)
                If Boolean.Parse(e.Arguments.ElementAt(1).ToString) = True Then
                    Me.myForm.Activate()
                    dispatchJob("bindShell()")
                End If
            Case Else
        End Select

        Return JSValue.Null
    End Function

    Public Function app_currentpos(ByVal Sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim result As New JSObject
        ' Screen coordinates of the form's top-left corner.
        result("x") = Me.myForm.Left
        result("y") = Me.myForm.Top
        Return result
    End Function

    Public Function app_getCursor(ByVal Sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim result As New JSObject
        ' localX and localY are relative to the form's client area: with the client origin at
        ' screen (100,50) and the cursor at (130,80), they are 30 and 30, while x and y stay 130
        ' and 80.
        result("localX") = Me.myForm.PointToClient(New Point(Cursor.Position.X, Cursor.Position.Y)).X
        result("localY") = Me.myForm.PointToClient(New Point(Cursor.Position.X, Cursor.Position.Y)).Y
        result("x") = Cursor.Position.X
        result("y") = Cursor.Position.Y
        Return result
    End Function

    Public Function app_setsize(ByVal args() As JSValue) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        ' Both values are parsed as integers, so text such as "800px" throws; width is set before
        ' height.
        Me.myForm.Width = Integer.Parse(args.ElementAt(0).ToString)
        Me.myForm.Height = Integer.Parse(args.ElementAt(1).ToString)
        Return True
    End Function

    Public Function app_setpos(ByVal args() As JSValue) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        ' Left and Top are screen coordinates; the same parsing rules as app_setsize apply.
        Me.myForm.Left = Integer.Parse(args.ElementAt(0).ToString)
        Me.myForm.Top = Integer.Parse(args.ElementAt(1).ToString)
        Return True
    End Function

    Public Function app_getAll(ByVal sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim result As New JSObject()
        result("name") = AppName
        ' The key keeps this exact spelling, and it reports the constant, not runtimeVersion,
        ' which updateApp.Info can change.
        result("NitixVersion") = NitrixVersion
        result("version") = AppVersion
        result("currentUser") = Environment.UserName
        Return result
    End Function

    Public Function app_close(ByVal sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        ' Application.Exit closes all forms of the process.
        Application.Exit()
        Return JSValue.Null
    End Function

    Public Function app_minimize(ByVal sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Me.myForm.WindowState = FormWindowState.Minimized
        Return JSValue.Null
    End Function

    Public Function app_maximize(ByVal sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Me.myForm.WindowState = FormWindowState.Maximized
        Return JSValue.Null
    End Function

    Public Function app_normal(ByVal sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        Me.myForm.WindowState = FormWindowState.Normal
        Return JSValue.Null
    End Function

    Public Function app_restart(ByVal sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        ' Application.Restart closes the app and starts it again with the same command line.
        Application.Restart()
        Return JSValue.Null
    End Function

    Public Function app_get(ByVal sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("app") = False Then
            LogError("perm0:app", "You need permission to access this object")
            Return JSValue.Null
        End If
        ' Keys are case-sensitive: "Name" returns the form caption, which follows the page title,
        ' and an unknown key returns the text "null", not a script null.
        Dim p = e.Arguments.GetValue(0).ToString
        Select Case p
            Case "applicationName"
                Return AppName
            Case "Name"
                Return Me.myForm.Text
            Case "applicationVersion"
                Return AppVersion
            Case "runtimeVersion"
                Return runtimeVersion
            Case "currentUser"
                Return Environment.UserName
            Case Else
                Return "null"
        End Select
    End Function

#End Region

#Region "Network APIs"

    ''' <summary>
    ''' Arguments are the URL, the local path, a user name, a password, a progress callback and a
    ''' completion callback. The download runs asynchronously and no value is returned to the
    ''' caller.
    ''' </summary>
    Private Function net_SdownloadFile(ByVal sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("net") = False Then
            LogError("perm0:net", "You need permission to access this object")
            Return JSValue.Null
        End If
        'return using objects
        Dim wc As WebClient = New WebClient()
        Dim reportP As JSFunction = CType(e.Arguments.ElementAt(4), JSFunction)
        Dim reportC As JSFunction = CType(e.Arguments.ElementAt(5), JSFunction)

        AddHandler wc.DownloadFileCompleted, Sub(s As Object, d As System.ComponentModel.AsyncCompletedEventArgs)
                                                 ' WebClient raises DownloadFileCompleted for
                                                 ' success, error and cancellation alike, so the
                                                 ' callback gets no status and cannot tell them
                                                 ' apart.
                                                 reportC.Call(Nothing, Nothing)
                                             End Sub
        AddHandler wc.DownloadProgressChanged, Sub(s As Object, d As DownloadProgressChangedEventArgs)
                                                   ' Progress is reported as a whole percentage from 0
                                                   ' to 100.
                                                   reportP.Call(Nothing, New JSValue() {New JSValue(d.ProgressPercentage)})
                                               End Sub

        Dim uri As New Uri(e.Arguments.ElementAt(0).ToString)
        wc.Credentials = New NetworkCredential(e.Arguments.ElementAt(2), e.Arguments.ElementAt(3))
        wc.DownloadFileAsync(uri, e.Arguments.ElementAt(1).ToString)


    End Function


    ''' <summary>
    ''' Same flow as net_SdownloadFile without credentials, so the callbacks are the third and
    ''' fourth arguments.
    ''' </summary>
    Private Function net_downloadFile(ByVal sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("net") = False Then
            LogError("perm0:net", "You need permission to access this object")
            Return JSValue.Null
        End If
        'return using objects
        Dim wc As WebClient = New WebClient()
        Dim reportP As JSFunction = CType(e.Arguments.ElementAt(2), JSFunction)
        Dim reportC As JSFunction = CType(e.Arguments.ElementAt(3), JSFunction)

        AddHandler wc.DownloadFileCompleted, Sub(s As Object, d As System.ComponentModel.AsyncCompletedEventArgs)
                                                 reportC.Call(Nothing, Nothing)
                                             End Sub
        AddHandler wc.DownloadProgressChanged, Sub(s As Object, d As DownloadProgressChangedEventArgs)
                                                   reportP.Call(Nothing, New JSValue() {New JSValue(d.ProgressPercentage)})
                                               End Sub

        Dim uri As New Uri(e.Arguments.ElementAt(0).ToString)
        wc.DownloadFileAsync(uri, e.Arguments.ElementAt(1).ToString)


    End Function

    ''' <summary>
    ''' Arguments are the file, the target address, a user name and a password; a null user or
    ''' password becomes "". The upload blocks until it ends, and any failure returns False.
    ''' </summary>
    Private Function net_uploadFile(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("net") = False Then
            LogError("perm0:net", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim user As String = IIf(e.Arguments.ElementAt(2) = Nothing, "", e.Arguments.ElementAt(2).ToString()).ToString
        Dim pass As String = IIf(e.Arguments.ElementAt(3) = Nothing, "", e.Arguments.ElementAt(3).ToString()).ToString
        Try
            My.Computer.Network.UploadFile(e.Arguments.ElementAt(0).ToString, e.Arguments.ElementAt(1).ToString, user, pass)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Function net_ping(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("net") = False Then
            LogError("perm0:net", "You need permission to access this object")
            Return JSValue.Null
        End If
        ' Returns True or False from My.Computer.Network.Ping for the given host name or address.
        Return My.Computer.Network.Ping(e.Arguments.ElementAt(0).ToString)
    End Function

    Private Function net_available(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("net") = False Then
            LogError("perm0:net", "You need permission to access this object")
            Return JSValue.Null
        End If
        ' IsAvailable reports whether a network connection exists, not whether a given server can
        ' be reached.
        Return My.Computer.Network.IsAvailable()
    End Function

    ''' <summary>
    ''' Same argument layout as net_uploadFile but over FTP through UploadFile; because UploadFile
    ''' shows a message box and rethrows, a failure gives both the box and a False result.
    ''' </summary>
    Private Function net_FTPUpload(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("net") = False Then
            LogError("perm0:net", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim user As String = IIf(e.Arguments.ElementAt(2) = Nothing, "", e.Arguments.ElementAt(2).ToString()).ToString
        Dim pass As String = IIf(e.Arguments.ElementAt(3) = Nothing, "", e.Arguments.ElementAt(3).ToString()).ToString
        Try
            UploadFile(e.Arguments.ElementAt(0).ToString, e.Arguments.ElementAt(1).ToString, user, pass)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Uploads one file with an FtpWebRequest in binary mode, announcing its length first and then
    ''' copying it in 2 KB pieces. A 5000-byte file is sent as 2048, 2048 and 904 bytes; the next
    ''' read returns 0 and ends the loop.
    ''' </summary>
    Public Sub UploadFile(ByVal _FileName As String, ByVal _UploadPath As String, ByVal _FTPUser As String, ByVal _FTPPass As String)
        Dim _FileInfo As New System.IO.FileInfo(_FileName)

        ' Create FtpWebRequest object 
        Dim _FtpWebRequest As System.Net.FtpWebRequest = DirectCast(System.Net.FtpWebRequest.Create(New System.Uri(_UploadPath)), System.Net.FtpWebRequest)

        ' Provide the username and password 
        _FtpWebRequest.Credentials = New System.Net.NetworkCredential(_FTPUser, _FTPPass)

        ' With KeepAlive off, the control connection is closed after this one request.
        _FtpWebRequest.KeepAlive = False

        ' Let the host know that we are going to transfer a file 
        _FtpWebRequest.Timeout = 20000
        ' Timeout is in milliseconds, so requests that take over 20 seconds fail.
        _FtpWebRequest.Method = System.Net.WebRequestMethods.Ftp.UploadFile

        ' Specify data transfer type 
        _FtpWebRequest.UseBinary = True

        ' Notify FTP server about the size of the uploading file 
        _FtpWebRequest.ContentLength = _FileInfo.Length

        ' The buffer size is set to 2kb 
        Dim buffLength As Integer = 2048
        ' A Visual Basic array is declared by its upper bound, so buffLength - 1 gives exactly
        ' 2048 bytes.
        Dim buff As Byte() = New Byte(buffLength - 1) {}

        ' Opens a file to read
        Dim _FileStream As FileStream = _FileInfo.OpenRead()
        ' The file was opened before the Try, so the catch can close it even when opening the
        ' request stream fails.
        Try
            ' Stream to which the file to be upload is written 
            Dim _Stream As Stream = _FtpWebRequest.GetRequestStream()

            ' Read from the file stream 2kb at a time 
            Dim contentLen As Integer = _FileStream.Read(buff, 0, buffLength)

            ' Till Stream content ends 
            While contentLen <> 0
                ' Write Content from the file stream to the FTP Upload Stream 
                _Stream.Write(buff, 0, contentLen)
                contentLen = _FileStream.Read(buff, 0, buffLength)
            End While

            ' Close the file and stream 
            _Stream.Close()
            _Stream.Dispose()
            _FileStream.Close()
            _FileStream.Dispose()
        Catch ex As Exception
            _FileStream.Close()
            System.Windows.Forms.MessageBox.Show(ex.Message, "Upload Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            ' The bare Throw keeps the original stack trace and lets net_FTPUpload turn the
            ' failure into False.
            Throw
        End Try
    End Sub

#End Region

#Region "Storage APIs"

    ''' <summary>
    ''' The key is lower-cased, so "Theme" and "theme" are one key; RemoveAll followed by Add keeps
    ''' at most one entry per key and moves a replaced entry to the end.
    ''' </summary>
    Private Function storage_store(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("storage") = False Then
            LogError("perm0:storage", "You need permission to access this object")
            Return JSValue.Null
        End If
        Try
            Dim kvp As New KeyValuePair(Of String, String)(e.Arguments.ElementAt(0).ToString.ToLower, e.Arguments.ElementAt(1).ToString)
            isolatedTempStorage.RemoveAll(Function(p) p.Key = kvp.Key)
            isolatedTempStorage.Add(kvp)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks the key up in lower case with a linear scan; when nothing matches the loop ends
    ''' without a Return, so the function returns its default Nothing.
    ''' </summary>
    Private Function storage_fetch(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        If permissionGrantedFor("storage") = False Then
            LogError("perm0:storage", "You need permission to access this object")
            Return JSValue.Null
        End If
        Dim key = e.Arguments.ElementAt(0).ToString.ToLower

        For Each c In isolatedTempStorage
            If c.Key = key Then
                Return c.Value
            End If
        Next
    End Function

#End Region

#Region "Debug APIs"

    Private Function geterr(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        ' Entries are not quoted, so the result reads like "[perm0:fs > You need permission to
        ' access this object]".
        Return "[" & String.Join(",", errlist.ToArray()) & "]"
    End Function

    Private Function logErrorX(sender As Object, e As JavascriptMethodEventArgs) As JSValue
        ' A page-reported error is stored like a native one and shows a message box when
        ' notifications are on.
        LogError(e.Arguments.ElementAt(0), e.Arguments.ElementAt(1))
    End Function

    ''' <summary>
    ''' Only "notification.error" is recognized. Setting it to false stops the message boxes, but
    ''' LogError still stores every error.
    ''' </summary>
    Public Function debug_setOpt(ByVal Sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
        Select Case e.Arguments.ElementAt(0).ToString
            Case "notification.error"
                Me.usenotificationerror = Boolean.Parse(e.Arguments.ElementAt(1).ToString)
            Case Else
        End Select
        Return JSValue.Null
    End Function

#End Region

    ''' <summary>
    ''' Script dialogs other than prompts are shown as native message boxes titled with the app
    ''' name, with buttons and icon taken from the dialog flags.
    ''' </summary>
    Private Sub NiBase_ShowJavascriptDialog(ByVal sender As Object, ByVal e As JavascriptDialogEventArgs) Handles NiBase.ShowJavascriptDialog
        ' The ShowJavascriptDialog event is raised every time a script tries to display a 
        ' JS dialog. The event is cancellable (since it implements CancelEventArgs).
        '
        ' When the event is canceled, it means we want to display the dialog and let the
        ' control know whether the dialog was closed with OK or Cancel.

        If e.DialogFlags.HasFlag(JSDialogFlags.HasPromptField) Then
            ' Prompt dialogs get no message box; the event is only marked as not handled and
            ' returned.
            e.Handled = False
            e.Cancel = True
            Return
        End If

        ' Suppress the event.
        e.Handled = True

        ' Cancel the event.
        e.Cancel = True

        ' The chosen button goes back to the page by leaving Cancel True or setting it to False
        ' below.
        Dim dialogButton = MessageBox.Show(e.Message, String.Format(AppName), Utilities.GetMessageBoxButtons(e.DialogFlags), Utilities.GetMessageBoxIcon(e.DialogFlags))


        ' Only OK clears Cancel; any other button leaves it True, which the page receives as a
        ' dismissed dialog.
        If dialogButton = Windows.Forms.DialogResult.OK Then
            e.Cancel = False
        Else
            Return
        End If

    End Sub


#Region "Temp task threading"
    ''' <summary>
    ''' Appends a script under the list lock, with taskerActive raised during the add so that tasktl
    ''' waits before removing the head; jobs run in the order they were queued.
    ''' </summary>
    Private Sub dispatchJob(ByVal task As String)
        Me.taskerActive = True
        SyncLock taskList
            taskList.Add(task)
        End SyncLock
        Me.taskerActive = False
    End Sub

    ''' <summary>
    ''' Each pass of about 100 ms runs at most one job. The head job is read without being removed;
    ''' if the document is not ready, it stays and is tried again on the next pass. The loop ends
    ''' once isMainFormDead returns True.
    ''' </summary>
    Private Sub tasktl()
        While True
            If taskSleeper < 100 Then
                taskSleeper += 1
            Else
                taskSleeper = 0
            End If
            If Me.isMainFormDead = True Then
                Return
            End If
            If taskList.Count > 0 Then
                Dim job As String = taskList.First
                If NiBase.IsDocumentReady = True Then
                    ' Invoke moves the script onto the view's UI thread and blocks until it has
                    ' run, so a job is removed only after it has executed.
                    NiBase.Invoke(Sub()
                                      Me.NiBase.ExecuteJavascript(job)
                                  End Sub)
                    ' Waits out any dispatchJob that is adding at this moment before removing the
                    ' head.
                    While taskerActive = True
                        Thread.Sleep(50)
                    End While
                    taskerActive = True
                    SyncLock taskList
                        taskList.RemoveAt(0)
                    End SyncLock
                    Me.taskerActive = False
                End If

            End If
            Thread.Sleep(100)
        End While
    End Sub
#End Region

#Region "Temp event threading"
    ''' <summary>
    ''' Queues a call for worktl, which later runs name('arg'), so ("draw", "titleChanged") becomes
    ''' draw('titleChanged') in the page.
    ''' </summary>
    Private Sub dispatchEvent(ByVal name As String, ByVal arg1 As String)
        Dim x As New KeyValuePair(Of String, String)(name, arg1)
        Me.workerActive = True
        SyncLock workList
            workList.Add(x)
        End SyncLock
        Me.workerActive = False
    End Sub

    ''' <summary>
    ''' Same structure as tasktl for the event queue: one event per pass of about 100 ms, run only
    ''' once the document is ready and removed only after its call has run.
    ''' </summary>
    Private Sub worktl()
        While True
            If workSleeper < 100 Then
                workSleeper += 1
            Else
                workSleeper = 0
            End If
            If Me.isMainFormDead = True Then
                Return
            End If
            If workList.Count > 0 Then
                Dim ev As KeyValuePair(Of String, String) = workList.First
                If NiBase.IsDocumentReady = True Then
                    NiBase.Invoke(Sub()
                                      ' The argument is placed between single quotes, so it
                                      ' reaches the page function as a string.
                                      Me.NiBase.ExecuteJavascript(ev.Key & "('" & ev.Value & "')")
                                  End Sub)
                    While workerActive = True
                        Thread.Sleep(50)
                    End While
                    workerActive = True
                    SyncLock workList
                        workList.RemoveAt(0)
                    End SyncLock
                    Me.workerActive = False
                End If
            End If
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Reads isDead from the Form1 instance; when it is True, the web view is disposed on the UI
    ''' thread and True tells the caller's loop to stop. Any exception, such as myForm still being
    ''' Nothing, returns False and the loop goes on.
    ''' </summary>
    Private Function isMainFormDead() As Boolean
        Try
            If Me.myForm.isDead = True Then
                NiBase.Invoke(Sub()
                                  NiBase.Dispose()
                              End Sub)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region


End Class
