' Stand-in for the web control library's core (namespace Awesomium.Core), which is not to be had here:
' only the members that src/Nitrix.vb uses. A session is just the folder it keeps its data in.
Namespace Awesomium.Core

    Public NotInheritable Class WebCore
        Public Shared Property IsInitialized As Boolean

        ''' <summary>
        ''' The config is ignored, so no debugging port opens as it does in the library; only the
        ''' flag is set.
        ''' </summary>
        Public Shared Sub Initialize(ByVal config As WebConfig)
            IsInitialized = True
        End Sub

        ''' <summary>
        ''' The preferences are ignored, unlike the library's sessions, which apply them to their
        ''' views; only the data folder is made.
        ''' </summary>
        Public Shared Function CreateWebSession(ByVal dataPath As String, ByVal preferences As WebPreferences) As WebSession
            Directory.CreateDirectory(dataPath)
            Return New WebSession
        End Function
    End Class

    Public Class WebSession
    End Class

    Public Class WebConfig
        Public Property RemoteDebuggingPort As Integer
    End Class

    Public Class WebPreferences
        Public Property CanScriptsAccessClipboard As Boolean
        Public Property Databases As Boolean
        Public Property EnableGPUAcceleration As Boolean
        Public Property JavascriptViewChangeSource As Boolean
        Public Property JavascriptViewEvents As Boolean
        Public Property JavascriptViewExecute As Boolean
        Public Property WebGL As Boolean
        Public Property WebSecurity As Boolean
        Public Property CanScriptsCloseWindows As Boolean
        Public Property CanScriptsOpenWindows As Boolean
        Public Property FileAccessFromFileURL As Boolean
        Public Property UniversalAccessFromFileURL As Boolean
    End Class

    Public Enum DocumentReadyState
        Loaded
    End Enum

    <Flags>
    Public Enum JSDialogFlags
        None = 0
        HasCancelButton = 1
        HasPromptField = 2
    End Enum

    Public Class DocumentReadyEventArgs
        Inherits EventArgs
        Public Property ReadyState As DocumentReadyState
    End Class

    Public Class TitleChangedEventArgs
        Inherits EventArgs
        Public Property Title As String
    End Class

    Public Class FrameEventArgs
        Inherits EventArgs
    End Class

    Public Class WebViewEventArgs
        Inherits EventArgs
    End Class

    ' Raised by the page's alert, confirm and prompt; a handler that leaves Cancel False has answered OK.
    Public Class JavascriptDialogEventArgs
        Inherits ComponentModel.CancelEventArgs
        Public Property Message As String
        Public Property DialogFlags As JSDialogFlags
        Public Property Handled As Boolean
    End Class

    Public Class JavascriptMethodEventArgs
        Inherits EventArgs
        Public Property Arguments As JSValue()
    End Class

    Public Delegate Function JavascriptMethodHandler(ByVal sender As Object, ByVal e As JavascriptMethodEventArgs) As JSValue
    Public Delegate Function JavascriptFunctionHandler(ByVal args() As JSValue) As JSValue

End Namespace
