' Stand-in for the host framework's error message form: it shows each error in a window that is not
' modal, so the dashboard keeps running, and writes it as one line to standard error.
Namespace FlexFlow.ffInterfaces
    Public Interface IFFErrorMessageForm
        Sub RaiseError(ByVal ex As Exception, ByVal details As String, ByVal source As String)
        Sub RaiseError(ByVal code As Integer, ByVal details As String, ByVal message As String)
    End Interface
End Namespace

Namespace ErrorMessage_Form
    Public Class ErrorMessageFormLoader
        Public Shared Function GetErrorMessageForm() As IFFErrorMessageForm
            Return New ErrorMessageForm
        End Function
    End Class

    Public Class ErrorMessageForm
        Inherits Form
        Implements IFFErrorMessageForm

        Private ReadOnly Message As New Label With {.Dock = DockStyle.Fill}

        Public Sub New()
            Text = "Error"
            Controls.Add(Message)
        End Sub

        Public Sub RaiseError(ByVal ex As Exception, ByVal details As String, ByVal source As String) Implements IFFErrorMessageForm.RaiseError
            ShowError(source & ": " & ex.Message)
        End Sub

        Public Sub RaiseError(ByVal code As Integer, ByVal details As String, ByVal message As String) Implements IFFErrorMessageForm.RaiseError
            ShowError("Error " & code & ": " & message)
        End Sub

        Private Sub ShowError(ByVal text As String)
            Console.Error.WriteLine(text)
            Message.Text = text
            Show()
        End Sub

        ''' <summary>Closed by the user, the window only hides, so that it can show the next error.</summary>
        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            e.Cancel = e.CloseReason = CloseReason.UserClosing
            If e.Cancel Then Hide()
        End Sub
    End Class
End Namespace
