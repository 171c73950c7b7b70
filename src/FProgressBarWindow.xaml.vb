''' <summary>
''' Shows the progress of a transfer.
''' </summary>
Public Class FProgressBarWindow

    ''' <summary>
    ''' progress from 0 to 1. May be called from any thread: the bar is set on the window's own.
    ''' </summary>
    Public Sub SetCurrentProgress(progress As Double)
        Me.Dispatcher.InvokeAsync(Sub() Me.pbProgress.Value = progress)
    End Sub
End Class
