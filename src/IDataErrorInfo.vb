Namespace Global.Alrilio.Common.Entities
    ''' <summary>
    ''' Error info that also answers for a rule set and a rule source. ErrorProvider asks a
    ''' DataContext that implements it instead of the plain System.ComponentModel.IDataErrorInfo.
    ''' </summary>
    Public Interface IDataErrorInfo
        Inherits System.ComponentModel.IDataErrorInfo

        ''' <summary>
        ''' The error of one property; Nothing or empty when it is valid.
        ''' </summary>
        Default Overloads ReadOnly Property Item(ByVal propertyName As String, ByVal ruleSet As String, ByVal ruleSource As ValidationSpecificationSource) As String

        ''' <summary>
        ''' The error of the whole object; Nothing or empty when it is valid.
        ''' </summary>
        Default Overloads ReadOnly Property Item(ByVal ruleSet As String, ByVal ruleSource As ValidationSpecificationSource) As String
    End Interface
End Namespace
