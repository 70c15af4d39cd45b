' The main window: it opens the app whose manifest.json is named by the first command-line argument.
Public Class Form1
    Inherits Form

    'Read by Nitrix's worker threads, which end once it is True
    Public isDead As Boolean = False
    Dim nitrix As Nitrix

    'app.setOpt('system.immersive'): True takes the window's border away, False gives it back
    Public Property immersive As Boolean
        Get
            Return FormBorderStyle = FormBorderStyle.None
        End Get
        Set(ByVal value As Boolean)
            FormBorderStyle = If(value, FormBorderStyle.None, FormBorderStyle.Sizable)
        End Set
    End Property

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        nitrix = New Nitrix(Environment.GetCommandLineArgs(1))
        nitrix.attachNitrix(Me)
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        isDead = True
    End Sub
End Class
