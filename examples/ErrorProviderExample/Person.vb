''' <summary>
''' The example's model: Name and Age answer through IDataErrorInfo; Email's DataAnnotations rules
''' are applied through ErrorProvider.BindingOverride.
''' </summary>
Public Class Person
    Implements IDataErrorInfo

    Public Property Name As String = String.Empty

    Public Property Age As Integer

    <Required(), EmailAddress()>
    Public Property Email As String

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            ' No object-level error is ever reported; only Item answers, per property.
            Return Nothing
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Select Case columnName
                Case "Name"
                    ' A name of only spaces, such as "  ", trims to length 0 and counts as
                    ' missing.
                    If Name.Trim().Length = 0 Then Return "Name is required"
                Case "Age"
                    ' Both bounds pass, and a new Person's Age of 0 fails until it is set.
                    If Age < 1 OrElse Age > 150 Then Return "Age must be from 1 to 150"
            End Select
            Return Nothing
        End Get
    End Property
End Class
