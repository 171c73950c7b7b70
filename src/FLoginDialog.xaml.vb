''' <summary>
''' Asks for the cloud's address, the user name and the password.
''' </summary>
Public Class FLoginDialog

    Public Function GetCloudUrl() As String
        Return Me.txtCloudUrl.Text
    End Function

    Public Function GetUsername() As String
        Return Me.txtUsername.Text
    End Function

    Public Function GetPasswort() As String
        Return Me.txtPasswort.Password
    End Function

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub
End Class
