' The first-run dialog that lists the permissions an app's manifest asks for (Nitrix.checkpermissions).
Public Class permx

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
