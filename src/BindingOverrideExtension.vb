' Describes a validation override for one binding and lets XAML create it through a markup
' extension. BindingOverride holds the type and property whose rules should apply, and where the
' value to check comes from. BindingOverrideExtension exposes the same three properties and
' forwards them to the one BindingOverride it owns, which ProvideValue returns.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Data

Public Class BindingOverride
    Private _ownerType As System.Type
    Private _path As String

    ''' <summary>
    ''' Self is the default, and the setter keeps the value to Self or PreviousData.
    ''' </summary>
    Private _overrideRelativeSource As System.Windows.Data.RelativeSourceMode = RelativeSourceMode.Self

    Public Property ownerType() As System.Type
        Get
            Return _ownerType
        End Get
        Set(ByVal value As System.Type)
            _ownerType = value
        End Set
    End Property

    Public Property path() As System.String
        Get
            Return _path
        End Get
        Set(ByVal value As System.String)
            _path = value
        End Set
    End Property

    Public Property overrideRelativeSource() As System.Windows.Data.RelativeSourceMode
        Get
            Return _overrideRelativeSource
        End Get
        Set(ByVal value As System.Windows.Data.RelativeSourceMode)
            ' Any other mode, such as FindAncestor or TemplatedParent, throws and leaves the
            ' previous value in place.
            Select Case value
                Case RelativeSourceMode.PreviousData, RelativeSourceMode.Self
                    _overrideRelativeSource = value
                Case Else
                    Throw New Exception("Only PreviousData and Self are supported as overrideRelativesource")
            End Select
        End Set
    End Property
End Class

<MarkupExtensionReturnType(GetType(Alrilio.Wpf.Controls.BindingOverride))> _
Public Class BindingOverrideExtension
    Inherits MarkupExtension

    ''' <summary>
    ''' Created with the extension, so properties set in XAML write straight into the object that
    ''' ProvideValue later returns.
    ''' </summary>
    Private _bindingOverride As BindingOverride = New BindingOverride()

    Public Sub New()

    End Sub

    Public Property ownerType() As System.Type
        Get
            Return _bindingOverride.ownerType
        End Get
        Set(ByVal value As System.Type)
            _bindingOverride.ownerType = value
        End Set
    End Property

    Public Property path() As System.String
        Get
            Return _bindingOverride.path
        End Get
        Set(ByVal value As System.String)
            _bindingOverride.path = value
        End Set
    End Property

    Public Property overrideRelativeSource() As System.Windows.Data.RelativeSourceMode
        Get
            Return _bindingOverride.overrideRelativeSource
        End Get
        Set(ByVal value As System.Windows.Data.RelativeSourceMode)
            _bindingOverride.overrideRelativeSource = value
        End Set
    End Property

    ''' <summary>
    ''' The service provider is not consulted, and each call returns the same instance with whatever
    ''' properties were set before it.
    ''' </summary>
    Public Overrides Function ProvideValue(ByVal serviceProvider As System.IServiceProvider) As Object
        Return _bindingOverride
    End Function
End Class
