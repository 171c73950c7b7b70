''' <summary>
''' Asks for the name, the description and the HID under which a document is saved.
''' </summary>
Public Class FDocSaveDialog

    Public Sub New(cloudService As CloudServices)
        InitializeComponent()
        ' The HIDs are fetched at construction, so the CloudServices must already be logged in;
        ' otherwise GetHIDs throws.
        Me.lstHids.ItemsSource = cloudService.GetHIDs()
    End Sub

    ''' <summary>
    ''' The write-only properties fill the fields before the dialog is shown. The Get functions read
    ''' the user's entries back after ShowDialog.
    ''' </summary>
    Public WriteOnly Property ExportName As String
        Set(value As String)
            Me.txtName.Text = value
        End Set
    End Property

    Public WriteOnly Property ExportBeschreibung As String
        Set(value As String)
            Me.txtBeschreibung.Text = value
        End Set
    End Property

    Public WriteOnly Property ExportButtonText As String
        Set(value As String)
            Me.btnExport.Content = value
        End Set
    End Property

    Public Function GetExportName() As String
        Return Me.txtName.Text
    End Function

    Public Function GetExportBeschreibung() As String
        Return Me.txtBeschreibung.Text
    End Function

    Public Function GetSelectedHID() As String
        ' Gives Nothing when no HID is selected.
        Return Me.lstHids.SelectedItem
    End Function

    Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs)
        ' Setting DialogResult closes the window and makes ShowDialog return True.
        Me.DialogResult = True
    End Sub
End Class
