Namespace Global.Alrilio.Common.Utilities
    Public Class Formatter
        ''' <summary>
        ''' The failed rules' messages, one a line; an empty string when nothing failed.
        ''' </summary>
        Public Shared Function formatErrorMessage(ByVal results As ValidationResults) As String
            Dim messages As New List(Of String)
            For Each result As ValidationResult In results
                messages.Add(result.Message)
            Next
            Return String.Join(Environment.NewLine, messages)
        End Function
    End Class
End Namespace
