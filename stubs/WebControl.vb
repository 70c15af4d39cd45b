' Stand-in for the web control library's Windows Forms control (namespace Awesomium.Windows.Forms), a
' renderer that is not to be had here: only the members that src/Nitrix.vb uses. It draws nothing, but
' a page really runs: AngleSharp holds its DOM, and AngleSharp.Js with Jint runs its scripts on the UI
' thread, with the objects made by CreateGlobalJavascriptObject there under their names.

Namespace Awesomium.Windows.Forms

    Public Class WebControl
        Inherits Control

        Private ReadOnly scripting As New Scripting.JsScriptingService(New Js.JsScriptingOptions With {.RetainFunctionSourceText = True})
        Private ReadOnly context As IBrowsingContext = BrowsingContext.[New](Configuration.Default.WithCss())
        Private ReadOnly globals As New Dictionary(Of String, JSObject)
        Private document As Dom.IDocument
        Private engine As Engine
        ' Code parses as in a browser: a return outside a function is a syntax error.
        Private Shared ReadOnly parsing As New ScriptParsingOptions With {.AllowReturnOutsideFunction = False, .RetainFunctionSourceText = True}
        Private address As Uri
        Private loadedHref As String
        Private started As Boolean

        Public Event DocumentReady As EventHandler(Of DocumentReadyEventArgs)
        Public Event TitleChanged As EventHandler(Of TitleChangedEventArgs)
        Public Event LoadingFrameComplete As EventHandler(Of FrameEventArgs)
        Public Event ProcessCreated As EventHandler(Of WebViewEventArgs)
        Public Event ShowJavascriptDialog As EventHandler(Of JavascriptDialogEventArgs)

        Public Property WebSession As WebSession
        Public Property IsDocumentReady As Boolean

        Public ReadOnly Property IsLive As Boolean
            Get
                ' In the library, IsLive means the view's renderer process is running; here it is
                ' True as soon as the control has a window handle.
                Return IsHandleCreated
            End Get
        End Property

        ' Setting it loads that page once the UI thread is free, as a browser does.
        Public Property Source As Uri
            Get
                Return address
            End Get
            Set(ByVal value As Uri)
                address = value
                IsDocumentReady = False
                BeginInvoke(New Action(Sub() LoadPage(value)))
            End Set
        End Property

        Public Function CreateGlobalJavascriptObject(ByVal name As String) As JSObject
            ' The object reaches the page only as a copy of its members made when a page loads.
            ' Members set or bound later, and objects created after the load, are not seen until
            ' the next load. In the library, the global object is the page's own, so changes show
            ' at once.
            globals(name) = New JSObject
            Return globals(name)
        End Function

        Public Sub ExecuteJavascript(ByVal code As String)
            If engine Is Nothing Then Return
            ' The code runs at once and the call waits for it. In the library, ExecuteJavascript
            ' returns before the code runs. Code given before the first page has loaded is
            ' dropped.
            Run(Function() engine.Evaluate(code, parsing))
            FollowLocation()
        End Sub

        Public Function ExecuteJavascriptWithResult(ByVal code As String) As JSValue
            If engine Is Nothing Then Return JSValue.Null
            Return FromPage(Run(Function() engine.Evaluate(code, parsing)))
        End Function

        Private Sub LoadPage(ByVal page As Uri)
            If page IsNot address Then Return
            If Not started Then
                started = True
                RaiseEvent ProcessCreated(Me, New WebViewEventArgs)
            End If
            Dim html = ReadFile(page)
            document = context.OpenAsync(Sub(r) r.Content(html).Address(page.AbsoluteUri)).Result
            loadedHref = document.Location.Href
            engine = scripting.GetOrCreateJint(document)
            For Each g In globals
                engine.SetValue(g.Key, ToPage(g.Value))
            Next
            engine.SetValue("alert", New ClrFunction(engine, "alert", Function(t, a)
                                                                          ShowDialog(a, JSDialogFlags.None)
                                                                          Return ScriptValue.Undefined
                                                                      End Function))
            ' Unlike a browser, where OK gives the entered text, prompt here gives null whatever
            ' the handler answers, though its flags still ask for a prompt field.
            engine.SetValue("confirm", New ClrFunction(engine, "confirm", Function(t, a) ShowDialog(a, JSDialogFlags.HasCancelButton)))
            engine.SetValue("prompt", New ClrFunction(engine, "prompt", Function(t, a)
                                                                            ShowDialog(a, JSDialogFlags.HasCancelButton Or JSDialogFlags.HasPromptField)
                                                                            Return ScriptValue.Null
                                                                        End Function))
            ' Under Mono, AngleSharp.Js leaves AngleSharp.Css's element.style off the elements: give it to them.
            Dim getStyle As New ClrFunction(engine, "style", Function(t, a) ScriptValue.FromObject(engine, ElementCssInlineStyleExtensions.GetStyle(CObj(t).Value)))
            Run(Function() engine.Call(engine.Evaluate("(function (get) { var p = document.documentElement; while (Object.getPrototypeOf(Object.getPrototypeOf(p)) !== Object.prototype) p = Object.getPrototypeOf(p); if (!('style' in document.documentElement)) Object.defineProperty(p, 'style', {get: get}); })"), getStyle))
            For Each script In document.Scripts.ToArray()
                Dim code = If(script.HasAttribute("src"), ReadFile(New Uri(page, script.GetAttribute("src"))), script.Text)
                Run(Function() engine.Evaluate(code, parsing))
            Next
            RaiseEvent TitleChanged(Me, New TitleChangedEventArgs With {.Title = document.Title})
            RaiseEvent DocumentReady(Me, New DocumentReadyEventArgs With {.ReadyState = DocumentReadyState.Loaded})
            RaiseEvent LoadingFrameComplete(Me, New FrameEventArgs)
            IsDocumentReady = page Is address
            FollowLocation()
        End Sub

        ' Pages and their scripts come from files; what is not a file here reads as empty.
        Private Shared Function ReadFile(ByVal address As Uri) As String
            Return If(address.IsFile AndAlso File.Exists(address.LocalPath), File.ReadAllText(address.LocalPath), "")
        End Function

        ' A page that sent itself elsewhere (window.location) gets that page loaded.
        Private Sub FollowLocation()
            If document.Location.Href = loadedHref Then Return
            loadedHref = document.Location.Href
            Source = New Uri(loadedHref)
        End Sub

        ' A script error is only logged, as a browser does.
        Private Function Run(ByVal script As Func(Of ScriptValue)) As ScriptValue
            Try
                Return script()
            Catch ex As Exception
                Console.Error.WriteLine("script error: " & ex.Message)
                Return ScriptValue.Undefined
            End Try
        End Function

        Private Function ShowDialog(ByVal args() As ScriptValue, ByVal flags As JSDialogFlags) As Boolean
            Dim e As New JavascriptDialogEventArgs With {.Message = If(args.Length > 0, Jint.Runtime.TypeConverter.ToString(args(0)), ""), .DialogFlags = flags}
            RaiseEvent ShowJavascriptDialog(Me, e)
            Return Not e.Cancel
        End Function

        Friend Function CallFunction(ByVal fn As ScriptValue, ByVal thisObject As JSValue, ByVal args() As JSValue) As JSValue
            If InvokeRequired Then Return Invoke(New Func(Of JSValue)(Function() CallFunction(fn, thisObject, args)))
            Dim values = If(args, New JSValue() {}).Select(AddressOf ToPage).ToArray()
            Return FromPage(Run(Function() engine.Call(fn, ToPage(thisObject), values)))
        End Function

        Private Function FromPage(ByVal v As ScriptValue) As JSValue
            If v.IsNull() OrElse v.IsUndefined() Then Return JSValue.Null
            If v.IsString() OrElse v.IsNumber() OrElse v.IsBoolean() Then Return New JSValue(v.ToObject())
            If v.IsCallable() Then Return New JSFunction(Me, v)
            Return New JSValue(v)
        End Function

        Private Function ToPage(ByVal v As JSValue) As ScriptValue
            If v Is Nothing Then Return ScriptValue.Null
            If TypeOf v.Value Is ScriptValue Then Return v.Value
            If TypeOf v Is JSObject Then
                Dim obj As New ScriptObject(engine)
                For Each m In DirectCast(v, JSObject).Members
                    Dim handler = TryCast(m.Value, JavascriptMethodHandler)
                    If handler Is Nothing Then
                        obj.Set(m.Key, ToPage(m.Value))
                    Else
                        obj.Set(m.Key, New ClrFunction(engine, m.Key, Function(t, a) ToPage(handler(Me, New JavascriptMethodEventArgs With {.Arguments = a.Select(AddressOf FromPage).ToArray()}))))
                    End If
                Next
                Return obj
            End If
            If TypeOf v.Value Is JSValue() Then Return New Jint.Native.JsArray(engine, DirectCast(v.Value, JSValue()).Select(AddressOf ToPage).ToArray())
            Return ScriptValue.FromObject(engine, v.Value)
        End Function
    End Class

    Public NotInheritable Class Utilities
        Public Shared Function GetMessageBoxButtons(ByVal flags As JSDialogFlags) As MessageBoxButtons
            Return If(flags.HasFlag(JSDialogFlags.HasCancelButton), MessageBoxButtons.OKCancel, MessageBoxButtons.OK)
        End Function

        Public Shared Function GetMessageBoxIcon(ByVal flags As JSDialogFlags) As MessageBoxIcon
            Return If(flags.HasFlag(JSDialogFlags.HasCancelButton), MessageBoxIcon.Question, MessageBoxIcon.Information)
        End Function
    End Class

End Namespace
