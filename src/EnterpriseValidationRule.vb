Namespace Global.Alrilio.Common.Entities.Net35
    ''' <summary>
    ''' Checks a value against the rules that the property PropertyName of the type SourceTypeName
    ''' has in the rule set RulesetName from ValidationSpecificationSource.
    ''' </summary>
    Public Class EnterpriseValidationRule
        Inherits System.Windows.Controls.ValidationRule

        Private _sourceTypeName As String
        Private _propertyName As String
        Private _rulesetName As String
        Private _validationSpecificationSource As ValidationSpecificationSource = ValidationSpecificationSource.Both

        ''' <summary>
        ''' Assembly-qualified, so the type is found in any loaded assembly.
        ''' </summary>
        Public Property SourceTypeName() As String
            Get
                Return _sourceTypeName
            End Get
            Set(ByVal value As String)
                _sourceTypeName = value
            End Set
        End Property

        Public Property PropertyName() As String
            Get
                Return _propertyName
            End Get
            Set(ByVal value As String)
                _propertyName = value
            End Set
        End Property

        Public Property RulesetName() As String
            Get
                Return _rulesetName
            End Get
            Set(ByVal value As String)
                _rulesetName = value
            End Set
        End Property

        Public Property ValidationSpecificationSource() As ValidationSpecificationSource
            Get
                Return _validationSpecificationSource
            End Get
            Set(ByVal value As ValidationSpecificationSource)
                _validationSpecificationSource = value
            End Set
        End Property

        ''' <summary>
        ''' Invalid results carry the failed rules' messages, one a line, as ErrorContent.
        ''' </summary>
        Public Overrides Function Validate(ByVal value As Object, ByVal cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult
            Dim sourceType As System.Type = System.Type.GetType(_sourceTypeName, True)
            Dim validator As Validator = PropertyValidationFactory.GetPropertyValidator(sourceType, sourceType.GetProperty(_propertyName), _rulesetName, _validationSpecificationSource)
            Dim message As String = Alrilio.Common.Utilities.Formatter.formatErrorMessage(validator.Validate(value))
            If message.Length = 0 Then
                Return System.Windows.Controls.ValidationResult.ValidResult
            End If
            Return New System.Windows.Controls.ValidationResult(False, message)
        End Function
    End Class
End Namespace
