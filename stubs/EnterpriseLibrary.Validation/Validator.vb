' Stand-in for Enterprise Library's Validation block (see README.md). Attribute rules are the
' DataAnnotations ValidationAttributes on a type's public properties, checked by DataAnnotations;
' they belong to the default rule set only. No configuration file is read, so a validator from
' configuration has no rules.

Public Class Validator
    Private _properties As IEnumerable(Of PropertyInfo)
    Private _targetIsValue As Boolean

    ''' <summary>
    ''' targetIsValue: Validate is handed the value of the one property checked, not the object
    ''' that holds the properties.
    ''' </summary>
    Friend Sub New(ByVal properties As IEnumerable(Of PropertyInfo), ByVal targetIsValue As Boolean)
        _properties = properties
        _targetIsValue = targetIsValue
    End Sub

    Public Function Validate(ByVal target As Object) As ValidationResults
        Dim results As New ValidationResults()
        For Each prop As PropertyInfo In _properties
            Dim value As Object = If(_targetIsValue, target, prop.GetValue(target, Nothing))
            For Each rule As ValidationAttribute In prop.GetCustomAttributes(GetType(ValidationAttribute), True)
                If rule.IsValid(value) = False Then
                    results.Add(New ValidationResult(rule.FormatErrorMessage(prop.Name)))
                End If
            Next
        Next
        Return results
    End Function

    ''' <summary>
    ''' The properties among these that have attribute rules in this rule set and source.
    ''' </summary>
    Friend Shared Function ruledProperties(ByVal properties As IEnumerable(Of PropertyInfo), ByVal ruleset As String, ByVal source As ValidationSpecificationSource) As IEnumerable(Of PropertyInfo)
        If source = ValidationSpecificationSource.Configuration OrElse String.IsNullOrEmpty(ruleset) = False Then
            Return New PropertyInfo() {}
        End If
        Return properties.Where(Function(p) p.IsDefined(GetType(ValidationAttribute), True)).ToArray()
    End Function
End Class

Public NotInheritable Class ValidationFactory
    Public Shared Function CreateValidatorFromAttributes(ByVal targetType As Type, ByVal ruleset As String) As Validator
        Return create(targetType, ruleset, ValidationSpecificationSource.Attributes)
    End Function

    Public Shared Function CreateValidatorFromConfiguration(ByVal targetType As Type, ByVal ruleset As String) As Validator
        Return create(targetType, ruleset, ValidationSpecificationSource.Configuration)
    End Function

    Public Shared Function CreateValidator(ByVal targetType As Type, ByVal ruleset As String) As Validator
        Return create(targetType, ruleset, ValidationSpecificationSource.Both)
    End Function

    Private Shared Function create(ByVal targetType As Type, ByVal ruleset As String, ByVal source As ValidationSpecificationSource) As Validator
        Return New Validator(Validator.ruledProperties(targetType.GetProperties(), ruleset, source), False)
    End Function
End Class

Public NotInheritable Class PropertyValidationFactory
    Public Shared Function GetPropertyValidator(ByVal type As Type, ByVal propertyInfo As PropertyInfo, ByVal ruleset As String, ByVal source As ValidationSpecificationSource) As Validator
        Return New Validator(Validator.ruledProperties(New PropertyInfo() {propertyInfo}, ruleset, source), True)
    End Function
End Class
