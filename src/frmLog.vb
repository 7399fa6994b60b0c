''' <summary>
''' Appends each message as a new line in txtMessages, rerouting calls from other threads onto the
''' form's UI thread.
''' </summary>
Public Class frmLog

    Sub AddLogMessage(ByVal msg As String)
        ' This prevents a cross-thread error
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() AddLogMessage(msg)))
        Else
            txtMessages.AppendText(msg)
            txtMessages.AppendText(Environment.NewLine)
        End If
    End Sub

End Class
