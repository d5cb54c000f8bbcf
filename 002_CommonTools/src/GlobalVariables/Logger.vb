Namespace GlobalVariables

    ''' <summary>
    ''' Trace of the errors met during an execution (ExecutionVariables.logger); each one is kept
    ''' and written to the standard error output.
    ''' </summary>
    Public Class Logger
        Public Errors As New List(Of String)

        Public Sub ErrorText(ByVal text As String)
            Errors.Add(text)
            Console.Error.WriteLine(text)
        End Sub
    End Class

End Namespace
