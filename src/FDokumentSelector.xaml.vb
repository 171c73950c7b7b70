''' <summary>
''' Lists the documents of one HID, category and type.
''' </summary>
Public Class FDokumentSelector

    Public Sub New(cloudService As CloudServices, hid As String, cat As Integer, wid As Integer)
        InitializeComponent()
        ' Loads the list once at construction; the columns are the ones the cloud sends for each
        ' document.
        Me.dgDokumente.ItemsSource = cloudService.GetDokumentsForHID(hid, cat, wid).DefaultView
    End Sub

    Public Function GetSelectedDocID() As String
        Dim p_Row As DataRowView = Me.dgDokumente.SelectedItem
        ' Gives Nothing when no row is selected.
        Return p_Row?.Item("ID").ToString()
    End Function

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub
End Class
