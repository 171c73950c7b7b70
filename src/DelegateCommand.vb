''' <summary>
''' Command that runs the given action with the command parameter. It can always execute.
''' </summary>
Public Class DelegateCommand
    Implements ICommand

    Private ReadOnly m_Execute As Action(Of Object)

    Public Sub New(execute As Action(Of Object))
        m_Execute = execute
    End Sub

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        m_Execute(parameter)
    End Sub

    Public Sub RaiseCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub
End Class
