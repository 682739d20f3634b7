''' <summary>
''' Checks that formatErrorMessage puts each failed rule's message on its own line and returns an
''' empty string once every rule passes, validating one Customer twice with a single validator.
''' </summary>
Public Class FormatterTests
    Private Class Customer
        <Required(ErrorMessage:="Name is required")>
        Public Property Name As String

        <Range(18, 120, ErrorMessage:="Age must be from 18 to 120")>
        Public Property Age As Integer
    End Class

    <Fact>
    Public Sub formatErrorMessage_GivesEachFailedRuleOneALine_AndNothingOnceValid()
        Dim customer As New Customer()
        Dim validator As Microsoft.Practices.EnterpriseLibrary.Validation.Validator = Microsoft.Practices.EnterpriseLibrary.Validation.ValidationFactory.CreateValidator(GetType(Customer), String.Empty)

        Dim lines As String() = Alrilio.Common.Utilities.Formatter.formatErrorMessage(validator.Validate(customer)).Split(New String() {Environment.NewLine}, StringSplitOptions.None)
        ' A new Customer has Name Nothing and Age 0, so both Required and Range fail, giving two
        ' lines.
        Assert.Equal(New String() {"Name is required", "Age must be from 18 to 120"}, lines)

        customer.Name = "Ada"
        customer.Age = 36
        Assert.Equal(String.Empty, Alrilio.Common.Utilities.Formatter.formatErrorMessage(validator.Validate(customer)))
    End Sub
End Class
