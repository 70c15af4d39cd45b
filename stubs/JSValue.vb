' Stand-in for the web control library's script values (namespace Awesomium.Core): what passes between
' src/Nitrix.vb and a page. Value is a string, number or boolean, an array of JSValue, or a value of the
' page itself (Jint's), which goes back to the page as it came.

Namespace Awesomium.Core

    Public Class JSValue
        Public Shared ReadOnly Null As New JSValue(Nothing)
        Public ReadOnly Value As Object

        Public Sub New(ByVal value As Object)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            If Value Is Nothing Then Return "null"
            If TypeOf Value Is ScriptValue Then Return Jint.Runtime.TypeConverter.ToString(Value)
            If TypeOf Value Is Boolean Then Return Value.ToString.ToLower
            Return Value.ToString
        End Function

        Public Shared Widening Operator CType(ByVal v As String) As JSValue
            Return New JSValue(v)
        End Operator

        Public Shared Widening Operator CType(ByVal v As Boolean) As JSValue
            Return New JSValue(v)
        End Operator

        Public Shared Widening Operator CType(ByVal v As Integer) As JSValue
            Return New JSValue(v)
        End Operator

        Public Shared Widening Operator CType(ByVal v As JSValue()) As JSValue
            Return New JSValue(v)
        End Operator

        Public Shared Narrowing Operator CType(ByVal v As JSValue) As String
            Return v.ToString
        End Operator

        Public Shared Narrowing Operator CType(ByVal v As JSValue) As Integer
            Return CInt(v.Value)
        End Operator

        Public Shared Operator =(ByVal a As JSValue, ByVal b As JSValue) As Boolean
            Return Equals(If(a Is Nothing, Nothing, a.Value), If(b Is Nothing, Nothing, b.Value))
        End Operator

        Public Shared Operator <>(ByVal a As JSValue, ByVal b As JSValue) As Boolean
            Return Not a = b
        End Operator
    End Class

    ' An object for the page: made in .NET with its members set by name, or bound to .NET methods.
    Public Class JSObject
        Inherits JSValue
        Implements IDisposable

        Friend ReadOnly Members As New Dictionary(Of String, Object)

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Friend Sub New(ByVal value As Object)
            MyBase.New(value)
        End Sub

        Default Public Property Item(ByVal name As String) As JSValue
            Get
                Return Members(name)
            End Get
            Set(ByVal value As JSValue)
                Members(name) = value
            End Set
        End Property

        Public Sub Bind(ByVal name As String, ByVal handler As JavascriptMethodHandler)
            Members(name) = handler
        End Sub

        Public Sub Bind(ByVal name As String, ByVal handler As JavascriptFunctionHandler)
            Bind(name, Function(sender, e) handler(e.Arguments))
        End Sub

        Public Sub BindAsync(ByVal name As String, ByVal handler As JavascriptMethodHandler)
            Bind(name, handler)
        End Sub

        Public Sub BindAsync(ByVal name As String, ByVal handler As JavascriptFunctionHandler)
            Bind(name, handler)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' A function of the page; Call runs it on the page's thread, from whatever thread calls.
    Public Class JSFunction
        Inherits JSObject

        Private ReadOnly view As WebControl

        Friend Sub New(ByVal view As WebControl, ByVal fn As ScriptValue)
            MyBase.New(fn)
            Me.view = view
        End Sub

        Public Function [Call](ByVal thisObject As JSValue, ByVal args() As JSValue) As JSValue
            Return view.CallFunction(Value, thisObject, args)
        End Function
    End Class

End Namespace
