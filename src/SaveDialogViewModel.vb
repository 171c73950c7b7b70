''' <summary>
''' DataContext of FDocumentCategorySelector: the rows of the grid and the commands that check them.
''' </summary>
Public Class SaveDialogViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_Data As DataView

    Public Property Data As DataView
        Get
            Return m_Data
        End Get
        Set(value As DataView)
            m_Data = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Data)))
        End Set
    End Property

    ' The grid hands its ItemsSource, a DataView, as the parameter.
    Public ReadOnly Property CommandSelectAll As New DelegateCommand(Sub(p) SetChecked(p, Function(c) True))
    Public ReadOnly Property CommandInvertSelect As New DelegateCommand(Sub(p) SetChecked(p, Function(c) Not c))
    Public ReadOnly Property CommandSelectAllTypes As New DelegateCommand(Sub(p) SetChecked(Me.Data, Function(c) True))

    Private Shared Sub SetChecked(view As DataView, checked As Func(Of Boolean, Boolean))
        For Each p_Row As DataRowView In view
            p_Row.Row("Checked") = checked(p_Row.Row("Checked"))
        Next
    End Sub
End Class
