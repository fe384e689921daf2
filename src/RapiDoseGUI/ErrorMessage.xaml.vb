''' <summary>
''' Interaction logic for ErrorMessage.xaml
''' </summary>
Public Class ErrorMessage
    Private _errorMessage As String
    Private _exception As Exception
    Private Sub New(ByVal Exception As Exception,
                    ByVal ErrorMessage As String)
        InitializeComponent()
        TextBoxErrorMessage.Text = ErrorMessage
        _errorMessage = ErrorMessage
        _exception = Exception
        ' Appends the exception's message to the block's existing text, so Exception must not be
        ' Nothing.
        TextBlockInfo.Text &= " " & _exception.Message
        TextBlockInfo.ToolTip = TextBlockInfo.Text
    End Sub

    Public Shared Function Show(ByVal Exception As Exception,
                                ByVal ErrorMessage As String) As MsgBoxResult
        Dim ins = New ErrorMessage(Exception, ErrorMessage)

        ' ShowDialog gives True only after ButtonOk sets DialogResult, which maps to Ok; False or
        ' Nothing, as from closing the window, maps to Cancel.
        Return If(ins.ShowDialog, MsgBoxResult.Ok, MsgBoxResult.Cancel)
    End Function
    Private Sub ButtonOk_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOk.Click
        DialogResult = True
    End Sub

    Private Sub ButtonCopy_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCopy.Click
        My.Computer.Clipboard.SetText(_errorMessage)
        ' DialogResult is never set here, so Show returns Cancel after a copy.
        Close()
    End Sub
End Class
