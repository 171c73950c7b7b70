''' <summary>
''' Lists the HIDs that the cloud knows.
''' </summary>
Public Class FHidSelector

    Public Sub New(cloudService As CloudServices)
        InitializeComponent()
        Me.lstHids.ItemsSource = cloudService.GetHIDs()
    End Sub

    Public Function GetSelectedHID() As String
        Return Me.lstHids.SelectedItem
    End Function

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub
End Class
