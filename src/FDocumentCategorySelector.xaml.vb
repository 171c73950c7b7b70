' Provides a selector window whose grid lists every DOC_WID value as a row under the single
' category Dokumentenaustausch, bound through a SaveDialogViewModel. The user checks a row and
' confirms; the caller then reads the category and word ids of the first checked row through the
' two getters after ShowDialog returns. The grid's context-menu commands are bound to the view
' model when the menu opens.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.Wpf.Controls

Public Class FDocumentCategorySelector


    ''' <summary>
    ''' Serves as both the DataContext and the source for the getters. It is created only at runtime
    ''' and stays Nothing in design mode.
    ''' </summary>
    Dim m_ViewModel As SaveDialogViewModel

    Public Sub New()

        ' In the designer, InitializeComponent and the data load are skipped entirely.
        If DesignerProperties.GetIsInDesignMode(Me) Then
            ' generated code for initializing in the designer (empty -> default constructor)
        Else
            ' runtime only code (code is not called in the designer)
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.m_ViewModel = New SaveDialogViewModel()
            Me.DataContext = Me.m_ViewModel


            Me.LoadData()
        End If
    End Sub

    Private Sub LoadData()

        Dim p_DataTable As New DataTable
        p_DataTable.Columns.Add("CATID", GetType(Integer))
        p_DataTable.Columns.Add("CAT", GetType(String))
        p_DataTable.Columns.Add("WORDID", GetType(Integer))
        p_DataTable.Columns.Add("WORD", GetType(String))
        ' Rows start unchecked; the getters find the user's choice only through this column.
        p_DataTable.Columns.Add("Checked", GetType(Boolean)).DefaultValue = False

        ' GetValues yields the enum members sorted by value, giving one row per word id.
        For Each wid As CloudServices.DOC_WID In [Enum].GetValues(GetType(CloudServices.DOC_WID))
            Dim p_DataRow As DataRow = p_DataTable.NewRow

            p_DataRow("CATID") = CType(CloudServices.DOC_CAT.Dokumentenaustausch, Integer)
            p_DataRow("CAT") = [Enum].GetName(GetType(CloudServices.DOC_CAT), CloudServices.DOC_CAT.Dokumentenaustausch)
            p_DataRow("WORDID") = CType(wid, Integer)
            p_DataRow("WORD") = [Enum].GetName(GetType(CloudServices.DOC_WID), wid)

            p_DataTable.Rows.Add(p_DataRow)
        Next

        Me.m_ViewModel.Data = p_DataTable.DefaultView

    End Sub

    Public Function GetSelectedCatId() As Integer?
        ' If several rows are checked, the first match wins. Both getters use the same filter, so
        ' category and word come from the same row, and with no checked row they return Nothing.
        Dim p_Row As DataRow() = Me.m_ViewModel.Data.Table.Select("Checked = 1")
        If (p_Row IsNot Nothing AndAlso p_Row.Length > 0) Then
            Return p_Row(0).Item("CATID")
        End If

        Return Nothing
    End Function
    Public Function GetSelectedWordId() As Integer?
        Dim p_Row As DataRow() = Me.m_ViewModel.Data.Table.Select("Checked = 1")
        If (p_Row IsNot Nothing AndAlso p_Row.Length > 0) Then
            Return p_Row(0).Item("WORDID")
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' A DialogResult of True is what the Dialogs helpers accept as confirmation; Button_Click sets
    ''' False, which they treat as cancel.
    ''' </summary>
    Private Sub btnSelectionOk()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dgEx_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Me.m_ViewModel.CommandSelectAllTypes.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Binds the select-all and invert commands each time the menu opens. A menu item is rebound
    ''' when it has no command yet or when its parameter is not the grid's current ItemsSource, so
    ''' the commands act on the rows currently shown; items with other names are left unchanged.
    ''' </summary>
    Private Sub dgEx_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        Dim p_DataGrid As TORTERIO.Wpf.Controls.DataGrid = CType(sender, TORTERIO.Wpf.Controls.DataGrid)

        If (p_DataGrid.ContextMenu?.Items.Count > 0) Then
            For Each item As FrameworkElement In p_DataGrid.ContextMenu.Items
                If (TypeOf item Is MenuItem) Then
                    Dim p_MenuItem As MenuItem = CType(item, MenuItem)
                    If (p_MenuItem.Command Is Nothing Or p_MenuItem.CommandParameter IsNot p_DataGrid.ItemsSource) Then
                        Select Case (p_MenuItem.Name)
                            Case "cmdSelectAll"
                                p_MenuItem.Command = Me.m_ViewModel.CommandSelectAll
                                p_MenuItem.CommandParameter = p_DataGrid.ItemsSource
                            Case "cmdInvertSelect"
                                p_MenuItem.Command = Me.m_ViewModel.CommandInvertSelect
                                p_MenuItem.CommandParameter = p_DataGrid.ItemsSource
                            Case Else
                                ' Nicht implementierte Kommandos
                        End Select
                    End If
                End If
            Next
        End If
    End Sub

End Class
