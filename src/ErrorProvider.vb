' Provides a decorator that checks bound values in the logical tree around it against its
' DataContext's error information, and shows the result through WPF's Validation error marks. A
' pass starts on Loaded, on a DataContext change, or on a change notification from the
' DataContext. Each pass walks down the logical tree from the provider's parent and finds each
' binding on a public static dependency property. For elements that share the provider's
' DataContext, it calls displayBindingError, which asks validateProperty or validateObject for a
' message and then marks or clears the binding. Attached properties on each element choose whether
' it is checked, the rule set and source, whole-object checks, and a BindingOverride that applies
' a named type's rules instead of the DataContext's. A one-item Object array carries the pass
' result through the walk, and the first element marked invalid is kept for
' getFirstInvalidElement.
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class ErrorProvider
    Inherits System.Windows.Controls.Decorator


    ''' <summary>
    ''' Defaults to True, so every bound element is checked unless it opts out with False.
    ''' </summary>
    Public Shared ReadOnly CausesValidationProperty As DependencyProperty = DependencyProperty.RegisterAttached("CausesValidation", _
                                                                                                                GetType(Boolean), _
                                                                                                                GetType(ErrorProvider), _
                                                                                                                New PropertyMetadata(True))
    Public Shared ReadOnly ErrorTemplateProperty As DependencyProperty = DependencyProperty.RegisterAttached("ErrorTemplate", _
                                                                                                                GetType(ControlTemplate), _
                                                                                                                GetType(ErrorProvider), _
                                                                                                                New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Nothing, the default, means the provider's DefaultRuleSet is used at check time.
    ''' </summary>
    Public Shared ReadOnly RuleSetProperty As DependencyProperty = DependencyProperty.RegisterAttached("RuleSet", _
                                                                                                                GetType(String), _
                                                                                                                GetType(ErrorProvider), _
                                                                                                                New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Holds an enum member name as text. The callback rejects any string that is not exactly a
    ''' ValidationSpecificationSource name, while Nothing is allowed and means DefaultRuleSource.
    ''' </summary>
    Public Shared ReadOnly RuleSourceProperty As DependencyProperty = DependencyProperty.RegisterAttached("RuleSource", _
                                                                                                                GetType(String), _
                                                                                                                GetType(ErrorProvider), _
                                                                                                                New PropertyMetadata(Nothing), _
                                                                                                                New ValidateValueCallback(AddressOf ruleSourceValidate))
    ''' <summary>
    ''' Any change of an element's override revalidates that element's subtree at once through
    ''' bindingOverrideChanged, including a change to Nothing.
    ''' </summary>
    Public Shared ReadOnly BindingOverrideProperty As DependencyProperty = DependencyProperty.RegisterAttached("BindingOverride", _
                                                                                                                GetType(BindingOverride), _
                                                                                                                GetType(ErrorProvider), _
                                                                                                                New PropertyMetadata(Nothing, AddressOf bindingOverrideChanged))
    ''' <summary>
    ''' False checks the bound property alone, and True asks for the errors of the whole object.
    ''' </summary>
    Public Shared ReadOnly IsObjectValidationProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsObjectValidation", _
                                                                                                                GetType(Boolean), _
                                                                                                                GetType(ErrorProvider), _
                                                                                                                New PropertyMetadata(False))
    ''' <summary>
    ''' Reset at the start of each validate(String) pass and set by displayBindingError to the first
    ''' element marked in walk order.
    ''' </summary>
    Private _firstInvalidElement As FrameworkElement
    ''' <summary>
    ''' The initializer reads the shared resource dictionary, so constructing the first
    ''' ErrorProvider loads it.
    ''' </summary>
    Private _defaultErrorTemplate As ControlTemplate = RedBorderErrorTemplate 'Just a little eye candy
    ''' <summary>
    ''' Passed to the rules as the rule set name when an element sets no RuleSet.
    ''' </summary>
    Private _defaultRuleSet As String = String.Empty
    ''' <summary>
    ''' Used as text, through ToString and then Enum.Parse, when an element sets no RuleSource.
    ''' </summary>
    Private _defaultRuleSource As ValidationSpecificationSource = ValidationSpecificationSource.Both

    ''' <summary>
    ''' Shared by both template properties and loaded once, on first use.
    ''' </summary>
    Private Shared dict As ResourceDictionary

    ''' <summary>
    ''' additionalInformation carries per-pass data: the result array for displayBindingError, and
    ''' Nothing for clearBindingError.
    ''' </summary>
    Private Delegate Sub BindingFoundCallbackDelegate(ByVal element As System.Windows.FrameworkElement, ByVal foundBinding As System.Windows.Data.Binding, ByVal dp As System.Windows.DependencyProperty, ByRef additionalInformation As Object)


    Public Sub New()

    End Sub

    Private Sub ErrorProvider_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If TypeOf (Me.DataContext) Is INotifyPropertyChanged Then
            ' Listens again after Unloaded; removing first keeps a single handler.
            RemoveHandler CType(Me.DataContext, INotifyPropertyChanged).PropertyChanged, AddressOf DataContext_PropertyChanged
            AddHandler CType(Me.DataContext, INotifyPropertyChanged).PropertyChanged, AddressOf DataContext_PropertyChanged
        End If
        ' An empty name checks every binding, so the view shows its state as soon as it loads.
        validate(String.Empty)
    End Sub

    Private Sub ErrorProvider_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' A DataContext that outlives the view no longer holds or rechecks it.
        If TypeOf (Me.DataContext) Is INotifyPropertyChanged Then
            RemoveHandler CType(Me.DataContext, INotifyPropertyChanged).PropertyChanged, AddressOf DataContext_PropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' Moves the change listener from the old DataContext to the new one before the full pass
    ''' below.
    ''' </summary>
    Private Sub ErrorProvider_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If TypeOf (e.OldValue) Is INotifyPropertyChanged Then
            ' The old DataContext's changes no longer recheck this form.
            RemoveHandler CType(e.OldValue, INotifyPropertyChanged).PropertyChanged, AddressOf DataContext_PropertyChanged
        End If
        If TypeOf (e.NewValue) Is INotifyPropertyChanged Then
            AddHandler CType(e.NewValue, INotifyPropertyChanged).PropertyChanged, AddressOf DataContext_PropertyChanged
        End If
        ' Revalidates every binding against the new DataContext. If the new value lacks
        ' IDataErrorInfo, no walk runs and existing marks are not touched.
        validate(String.Empty)
    End Sub

    ''' <summary>
    ''' Same as validate(String.Empty): checks every binding and returns False if any binding was
    ''' marked invalid.
    ''' </summary>
    Public Function validate() As Boolean
        Return validate(String.Empty)
    End Function

    Public Function validate(ByVal boundPropertyName As String) As Boolean
        ' Boxed in an array so displayBindingError, reached through the delegate, can set element
        ' 0 to False. The one array is shared by the whole walk and stays True when nothing is
        ' marked or no walk runs.
        Dim result() As Object = New Object() {True}
        _firstInvalidElement = Nothing
        If TypeOf (Me.DataContext) Is System.ComponentModel.IDataErrorInfo AndAlso MyBase.Parent IsNot Nothing Then
            ' The walk starts at the parent, not here, so all content under the parent is covered,
            ' including this provider. Without a parent yet there is nothing to check.
            findBindingsRecursively(MyBase.Parent, boundPropertyName, AddressOf displayBindingError, result)
        End If
        ' The Object in element 0 is converted back to Boolean on return.
        Return result(0)
    End Function

    ''' <summary>
    ''' Checks every binding in the subtree rooted at childObject and needs no Parent.
    ''' _firstInvalidElement is not reset here, so a newly marked child is recorded only when no
    ''' element was recorded before.
    ''' </summary>
    Public Function validate(ByVal childObject As DependencyObject) As Boolean
        Dim result() As Object = New Object() {True}
        If TypeOf (Me.DataContext) Is System.ComponentModel.IDataErrorInfo Then
            findBindingsRecursively(childObject, String.Empty, AddressOf displayBindingError, result)
        End If
        Return result(0)
    End Function

    ''' <summary>
    ''' Returns Nothing after a pass that marked no element.
    ''' </summary>
    Public Function getFirstInvalidElement() As FrameworkElement
        Return _firstInvalidElement
    End Function

    ''' <summary>
    ''' Clears the marks on every binding under the parent that shares the DataContext, regardless
    ''' of CausesValidation. No rules run, and _firstInvalidElement is left as it was.
    ''' </summary>
    Public Sub clear()
        clearInternal()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Loads the shared dictionary from the library's component resource the first time either
    ''' template property is read; later reads reuse it.
    ''' </summary>
    Public Shared ReadOnly Property RedBorderErrorTemplate() As ControlTemplate
        Get
            If dict Is Nothing Then
                Dim resourceUri As New System.Uri("pack://application:,,,/Alrilio.Wpf;component/Resource.xaml")
                dict = New ResourceDictionary()
                dict.Source = resourceUri
            End If
            Return dict.Item("RedBorderErrorTemplate")
        End Get
    End Property

    ''' <summary>
    ''' Reads the same shared dictionary under another key.
    ''' </summary>
    Public Shared ReadOnly Property BorderLessErrorTemplate() As ControlTemplate
        Get
            If dict Is Nothing Then
                Dim resourceUri As New System.Uri("pack://application:,,,/Alrilio.Wpf;component/Resource.xaml")
                dict = New ResourceDictionary()
                dict.Source = resourceUri
            End If
            Return dict.Item("BorderLessErrorTemplate")
        End Get
    End Property


    ''' <summary>
    ''' Applied by displayBindingError to an element that has no error template of its own, or only
    ''' an empty one.
    ''' </summary>
    Public Property DefaultErrorTemplate() As ControlTemplate
        Get
            Return _defaultErrorTemplate
        End Get
        Set(ByVal value As ControlTemplate)
            _defaultErrorTemplate = value
        End Set
    End Property

    Public Property DefaultRuleSet() As String
        Get
            Return _defaultRuleSet
        End Get
        Set(ByVal value As String)
            _defaultRuleSet = value
        End Set
    End Property

    Public Property DefaultRuleSource() As ValidationSpecificationSource
        Get
            Return _defaultRuleSource
        End Get
        Set(ByVal value As ValidationSpecificationSource)
            _defaultRuleSource = value
        End Set
    End Property

    ''' <summary>
    ''' Passing Nothing for dependencyObject throws instead of returning the default; the other
    ''' accessors below do the same.
    ''' </summary>
    Public Shared Function GetCausesValidation(ByVal dependencyObject As DependencyObject) As Boolean
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")

        Return dependencyObject.GetValue(CausesValidationProperty)
    End Function

    Public Shared Sub SetCausesValidation(ByVal dependencyObject As DependencyObject, ByVal value As Boolean)
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")

        dependencyObject.SetValue(CausesValidationProperty, value)
    End Sub

    ''' <summary>
    ''' Reads and writes WPF's Validation.ErrorTemplate on the element, so a template set here is
    ''' the one WPF shows for a marked binding.
    ''' </summary>
    Public Shared Function GetErrorTemplate(ByVal dependencyObject As DependencyObject) As ControlTemplate
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")

        Return System.Windows.Controls.Validation.GetErrorTemplate(dependencyObject)
    End Function

    Public Shared Sub SetErrorTemplate(ByVal dependencyObject As DependencyObject, ByVal value As ControlTemplate)
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")

        System.Windows.Controls.Validation.SetErrorTemplate(dependencyObject, value)
    End Sub

    Public Shared Function GetRuleSet(ByVal dependencyObject As DependencyObject) As String
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")

        Return dependencyObject.GetValue(RuleSetProperty)
    End Function

    Public Shared Sub SetRuleSet(ByVal dependencyObject As DependencyObject, ByVal value As String)
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")

        dependencyObject.SetValue(RuleSetProperty, value)
    End Sub

    Public Shared Function GetRuleSource(ByVal dependencyObject As DependencyObject) As String
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")

        Return dependencyObject.GetValue(RuleSourceProperty)
    End Function

    Public Shared Sub SetRuleSource(ByVal dependencyObject As DependencyObject, ByVal value As String)
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")
        ' Checking first gives an exception that lists the valid names. The validate callback's
        ' False would only make SetValue throw a generic ArgumentException.
        ' Nothing resets the element to DefaultRuleSource.
        If value IsNot Nothing Then validateRuleSource(value)
        dependencyObject.SetValue(RuleSourceProperty, value)
    End Sub

    ''' <summary>
    ''' Runs as the property's ValidateValueCallback for every value, including Nothing. Any
    ''' exception from validateRuleSource becomes False, which makes SetValue reject the value.
    ''' </summary>
    Private Shared Function ruleSourceValidate(ByVal value As Object) As Boolean
        Try
            If value IsNot Nothing Then
                validateRuleSource(value.ToString())
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing means the element is validated against the DataContext rather than an override.
    ''' </summary>
    Public Shared Function GetBindingOverride(ByVal dependencyObject As DependencyObject) As BindingOverride
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")
        Return dependencyObject.GetValue(BindingOverrideProperty)
    End Function

    Public Shared Sub SetBindingOverride(ByVal dependencyObject As DependencyObject, ByVal value As BindingOverride)
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")
        dependencyObject.SetValue(BindingOverrideProperty, value)
    End Sub

    ''' <summary>
    ''' Finds the nearest ErrorProvider among the logical ancestors and validates only the subtree
    ''' that starts at d. If d is not yet under a provider, as while XAML is still building the
    ''' tree, nothing runs now; the next full pass reads the override anyway.
    ''' </summary>
    Private Shared Sub bindingOverrideChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim ancestor As System.Windows.DependencyObject = System.Windows.LogicalTreeHelper.GetParent(d)
        While ancestor IsNot Nothing AndAlso TypeOf (ancestor) Is ErrorProvider = False
            ancestor = System.Windows.LogicalTreeHelper.GetParent(ancestor)
        End While
        If ancestor IsNot Nothing Then
            CType(ancestor, ErrorProvider).validate(d)
        End If
    End Sub

    Public Shared Function GetIsObjectValidation(ByVal dependencyObject As DependencyObject) As Boolean
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")

        Return dependencyObject.GetValue(IsObjectValidationProperty)
    End Function

    Public Shared Sub SetIsObjectValidation(ByVal dependencyObject As DependencyObject, ByVal value As Boolean)
        If dependencyObject Is Nothing Then Throw New ArgumentNullException("dependencyObject")

        dependencyObject.SetValue(IsObjectValidationProperty, value)
    End Sub


    ''' <summary>
    ''' Enum.IsDefined with a string matches member names exactly, case included. "Both" passes,
    ''' while "both" or "2" throws an Exception that names the three valid values.
    ''' </summary>
    Private Shared Sub validateRuleSource(ByVal value As String)
        If [Enum].IsDefined(GetType(ValidationSpecificationSource), value) = False Then
            Throw New Exception(String.Format("{0} is not a valid value for RuleSource and is being ignored. " + "Valid values are: {1}, {2}, {3}", value, ValidationSpecificationSource.Attributes, ValidationSpecificationSource.Configuration, ValidationSpecificationSource.Both))
        End If

    End Sub

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Without a parent there is nothing to clear. Nothing is passed as the extra information
    ''' because clearBindingError ignores it.
    ''' </summary>
    Private Sub clearInternal()
        If MyBase.Parent IsNot Nothing Then findBindingsRecursively(MyBase.Parent, String.Empty, AddressOf clearBindingError, Nothing)
    End Sub
#End Region


    ''' <summary>
    ''' Revalidates only bindings whose path equals the changed property name. An empty or Nothing
    ''' name compares equal to String.Empty in Visual Basic, so it rechecks every binding.
    ''' Notifications for "IsValid" start no pass.
    ''' </summary>
    Private Sub DataContext_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName <> "IsValid" Then
            validate(e.PropertyName)
        End If

    End Sub

#Region "Private Methods"
    ''' <summary>
    ''' Depth-first walk over the logical tree. On each element it reflects the public static fields
    ''' and properties of the element's type and base types that hold a DependencyProperty, so a
    ''' TextBox yields TextProperty but not attached properties declared on other types. The same
    ''' callback and extra information are passed down to every level.
    ''' </summary>
    Private Sub findBindingsRecursively(ByVal element As DependencyObject, ByVal boundPropertyName As String, ByVal callbackDelegate As BindingFoundCallbackDelegate, ByRef additionalCallBackInformation As Object)
        Dim members As MemberInfo() = element.GetType().GetMembers(BindingFlags.FlattenHierarchy Or BindingFlags.Static Or BindingFlags.Public)

        For Each member As MemberInfo In members
            Dim dp As DependencyProperty = Nothing



            If member.MemberType = MemberTypes.Field Then

                Dim field As FieldInfo = CType(member, FieldInfo)
                If (GetType(DependencyProperty)).IsAssignableFrom(field.FieldType) Then
                    ' The member is static, so GetValue ignores the element argument.
                    dp = CType(field.GetValue(element), DependencyProperty)
                End If
            ElseIf member.MemberType = MemberTypes.Property Then
                Dim prop As PropertyInfo = CType(member, PropertyInfo)
                If (GetType(DependencyProperty)).IsAssignableFrom(prop.PropertyType) Then
                    dp = CType(prop.GetValue(element, Nothing), DependencyProperty)
                End If
            End If

            If dp IsNot Nothing Then
                Dim b As Binding = BindingOperations.GetBinding(element, dp)
                ' The path match is exact and case-sensitive against Binding.Path.Path, so
                ' "Address.City" matches only that full string; a binding with no path is bound to the
                ' whole DataContext and is checked only when every binding is. GetBinding returns only
                ' plain Binding objects, so MultiBinding and PriorityBinding are skipped.
                If b IsNot Nothing AndAlso ((b.Path IsNot Nothing AndAlso b.Path.Path = boundPropertyName) OrElse boundPropertyName = String.Empty) Then
                    ' Only FrameworkElements whose DataContext equals the provider's, by
                    ' Object.Equals, reach the callback. A subtree bound to another object, such
                    ' as a list item, is walked but not checked.
                    If TypeOf (element) Is FrameworkElement Then
                        If Object.Equals(Me.DataContext, CType(element, FrameworkElement).DataContext) Then

                            callbackDelegate.Invoke(CType(element, FrameworkElement), b, dp, additionalCallBackInformation)
                        End If
                    End If
                End If
            End If
        Next

        ' Children are read from the logical tree only for FrameworkElement and
        ' FrameworkContentElement. Children that are not DependencyObjects, such as plain strings,
        ' are skipped.
        If TypeOf (element) Is FrameworkElement OrElse TypeOf (element) Is FrameworkContentElement Then
            For Each child As Object In LogicalTreeHelper.GetChildren(element)
                If TypeOf (child) Is DependencyObject Then
                    findBindingsRecursively(CType(child, DependencyObject), boundPropertyName, callbackDelegate, additionalCallBackInformation)
                End If
            Next
        End If
    End Sub

    Private Sub clearBindingError(ByVal element As System.Windows.FrameworkElement, ByVal foundBinding As System.Windows.Data.Binding, ByVal dp As System.Windows.DependencyProperty, ByRef additionalCallbackInformation As Object)
        ' Used both by clear and by displayBindingError when the rules pass, so a binding that was
        ' marked before loses its mark.
        System.Windows.Controls.Validation.ClearInvalid(element.GetBindingExpression(dp))
    End Sub

    ''' <summary>
    ''' Marks the binding invalid when the rules return a non-empty message, and clears an earlier
    ''' mark when they pass.
    ''' </summary>
    Private Sub displayBindingError(ByVal element As System.Windows.FrameworkElement, ByVal foundBinding As System.Windows.Data.Binding, ByVal dp As System.Windows.DependencyProperty, ByRef additionalCallbackInformation As Object)
        ' With CausesValidation False the element is skipped entirely: no rules run, and an
        ' existing mark stays.
        Dim causesValidation As Boolean = ErrorProvider.GetCausesValidation(element)

        If causesValidation = True Then
            Dim message As String = Nothing
            Dim ruleSet As String = ErrorProvider.GetRuleSet(element)
            If ruleSet Is Nothing Then ruleSet = Me.DefaultRuleSet
            Dim ruleSource As String = ErrorProvider.GetRuleSource(element)
            If ruleSource Is Nothing Then
                ruleSource = Me.DefaultRuleSource.ToString()
            Else
                ' An explicit value is rechecked, so an invalid name throws with the list of valid
                ' names before Enum.Parse is reached. That exception leaves the whole pass.
                ErrorProvider.validateRuleSource(ruleSource)
            End If
            ' With no RuleSource set and DefaultRuleSource Both, ruleSource is "Both" and parses
            ' back to ValidationSpecificationSource.Both.
            Dim ruleSourceEnum As ValidationSpecificationSource = [Enum].Parse(GetType(ValidationSpecificationSource), ruleSource)
            Dim isObjectValidation As Boolean = ErrorProvider.GetIsObjectValidation(element)
            If isObjectValidation = False Then
                message = validateProperty(element, foundBinding, dp, ruleSet, ruleSourceEnum)
            Else
                message = validateObject(element, foundBinding, dp, ruleSet, ruleSourceEnum)
            End If

            ' A Nothing or empty message counts as valid and clears the binding's mark.
            If message IsNot Nothing AndAlso message.Length > 0 Then

                ' Ensure there is a control template given before attempting to show an error
                Dim template As ControlTemplate = ErrorProvider.GetErrorTemplate(element)
                ' Falls back to DefaultErrorTemplate when the element has no template of its own
                ' (only WPF's default one) or an empty one.
                If template Is Nothing OrElse template.HasContent = False OrElse DependencyPropertyHelper.GetValueSource(element, System.Windows.Controls.Validation.ErrorTemplateProperty).BaseValueSource = BaseValueSource.Default Then
                    ' The fallback is written into Validation.ErrorTemplate on the element, so it
                    ' stays for later marks.
                    ErrorProvider.SetErrorTemplate(element, Me.DefaultErrorTemplate)
                End If
                ' Sets the pass result to False; valid elements met before or after never set it
                ' back.
                CType(additionalCallbackInformation, Object())(0) = False


                ' Apply the error template both to the visual element and the associated data element

                Dim expression As BindingExpression = element.GetBindingExpression(dp)
                ' The message becomes the ValidationError's ErrorContent, which the error template
                ' can show; the ExceptionValidationRule fills the rule argument.
                Dim bindingError As New ValidationError(New ExceptionValidationRule(), expression, message, Nothing)
                System.Windows.Controls.Validation.MarkInvalid(expression, bindingError)
                ' Keeps the first element marked in walk order, which getFirstInvalidElement
                ' returns.
                If _firstInvalidElement Is Nothing Then _firstInvalidElement = element
            Else
                clearBindingError(element, foundBinding, dp, additionalCallbackInformation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing or an empty string when valid. Without an override, the DataContext answers
    ''' for the binding path, and the Alrilio interface also receives ruleSet and ruleSource. With
    ''' an override, the rules of ownerType.path are used.
    ''' </summary>
    Private Function validateProperty(ByVal element As FrameworkElement, ByVal foundBinding As Binding, ByVal dp As DependencyProperty, ByVal ruleSet As String, ByVal ruleSource As ValidationSpecificationSource) As String
        Dim message As String = Nothing
        Dim overrideInfo As BindingOverride = ErrorProvider.GetBindingOverride(element)
        If overrideInfo Is Nothing Then
            ' A binding with no path asks about the empty property name.
            Dim path As String = If(foundBinding.Path Is Nothing, String.Empty, foundBinding.Path.Path)
            ' The extended interface is tested first, so its indexer, which also takes the rule
            ' set and source, is preferred over the standard one.
            If TypeOf (Me.DataContext) Is Alrilio.Common.Entities.IDataErrorInfo Then
                message = CType(Me.DataContext, Alrilio.Common.Entities.IDataErrorInfo).Item(path, ruleSet, ruleSource)
            Else
                message = CType(Me.DataContext, System.ComponentModel.IDataErrorInfo).Item(path)
            End If
        Else
            Dim enterpriseRule As New Alrilio.Common.Entities.Net35.EnterpriseValidationRule()
            ' ownerType and path must both be set; the rule names the property by
            ' assembly-qualified type name and property name.
            enterpriseRule.SourceTypeName = overrideInfo.ownerType.AssemblyQualifiedName
            enterpriseRule.PropertyName = overrideInfo.path
            enterpriseRule.RulesetName = ruleSet
            enterpriseRule.ValidationSpecificationSource = ruleSource
            ' The setter of overrideRelativeSource rejects other modes, so one of these two
            ' branches always runs.
            Select Case overrideInfo.overrideRelativeSource
                Case RelativeSourceMode.Self
                    ' Self validates the target value now held by dp on the element, for example a
                    ' TextBox's text, rather than the source property.
                    Dim outcome As System.Windows.Controls.ValidationResult = enterpriseRule.Validate(element.GetValue(dp), System.Globalization.CultureInfo.CurrentUICulture)
                    If outcome.IsValid = False Then
                        message = outcome.ErrorContent.ToString()
                    End If
                Case RelativeSourceMode.PreviousData
                    ' PreviousData reads the public property named path directly from the
                    ' element's DataContext by reflection. path must therefore be a single
                    ' property name on the DataContext's runtime type; a dotted path finds no
                    ' property.
                    Dim value As Object = element.DataContext.GetType.GetProperty(overrideInfo.path).GetValue(element.DataContext, Nothing)
                    Dim outcome As System.Windows.Controls.ValidationResult = enterpriseRule.Validate(value, System.Globalization.CultureInfo.CurrentUICulture)
                    If outcome.IsValid = False Then
                        message = outcome.ErrorContent.ToString()
                    End If
            End Select

        End If
        Return message
    End Function

    ''' <summary>
    ''' Asks for the errors of an entire object rather than of one property; Nothing or an empty
    ''' string means valid.
    ''' </summary>
    Private Function validateObject(ByVal element As FrameworkElement, ByVal foundBinding As Binding, ByVal dp As DependencyProperty, ByVal ruleSet As String, ByVal ruleSource As ValidationSpecificationSource) As String
        Dim message As String = Nothing
        Dim overrideInfo As BindingOverride = ErrorProvider.GetBindingOverride(element)
        If overrideInfo Is Nothing Then
            If TypeOf (Me.DataContext) Is Alrilio.Common.Entities.IDataErrorInfo Then
                ' Without an override the DataContext answers: the extended interface takes the
                ' rule set and source, and the standard one returns its Error text.
                message = CType(Me.DataContext, Alrilio.Common.Entities.IDataErrorInfo).Item(ruleSet, ruleSource)
            Else
                message = CType(Me.DataContext, System.ComponentModel.IDataErrorInfo).Error
            End If
        Else
            Dim obj As Object = Nothing
            Select Case overrideInfo.overrideRelativeSource
                Case RelativeSourceMode.Self
                    obj = element.GetValue(dp)
                Case RelativeSourceMode.PreviousData
                    obj = element.DataContext.GetType.GetProperty(overrideInfo.path).GetValue(element.DataContext, Nothing)
            End Select
            ' A Nothing object, such as an unset DataContext property, counts as valid.
            If obj IsNot Nothing Then
                ' The validator follows ruleSource (attributes only, configuration only, or both),
                ' and the formatted result of its Validate call is the message.
                Select Case ruleSource
                    Case ValidationSpecificationSource.Attributes
                        message = Alrilio.Common.Utilities.Formatter.formatErrorMessage(ValidationFactory.CreateValidatorFromAttributes(obj.GetType(), ruleSet).Validate(obj))
                    Case ValidationSpecificationSource.Configuration
                        message = Alrilio.Common.Utilities.Formatter.formatErrorMessage(ValidationFactory.CreateValidatorFromConfiguration(obj.GetType(), ruleSet).Validate(obj))
                    Case ValidationSpecificationSource.Both
                        message = Alrilio.Common.Utilities.Formatter.formatErrorMessage(ValidationFactory.CreateValidator(obj.GetType(), ruleSet).Validate(obj))
                End Select
            End If
        End If
        Return message
    End Function
#End Region

End Class
