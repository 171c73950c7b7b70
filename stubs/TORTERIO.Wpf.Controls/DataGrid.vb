' Stand-in for the outside assembly TORTERIO.Wpf.Controls: a WPF DataGrid whose context menu
' holds the two items that FDocumentCategorySelector binds to its view model's commands.
Public Class DataGrid
    Inherits System.Windows.Controls.DataGrid

    Public Sub New()
        Me.ContextMenu = New ContextMenu()
        Me.ContextMenu.Items.Add(New MenuItem With {.Name = "cmdSelectAll", .Header = "Alle auswählen"})
        Me.ContextMenu.Items.Add(New MenuItem With {.Name = "cmdInvertSelect", .Header = "Auswahl umkehren"})
    End Sub
End Class
