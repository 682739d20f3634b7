' Stand-in for Enterprise Library's Validation block (see README.md): the failed rules of one check.

Public Class ValidationResult
    Private _message As String

    Public Sub New(ByVal message As String)
        _message = message
    End Sub

    Public ReadOnly Property Message() As String
        Get
            Return _message
        End Get
    End Property
End Class

Public Class ValidationResults
    Inherits System.Collections.ObjectModel.Collection(Of ValidationResult)
End Class
