Imports System.Windows
Imports System.Windows.Markup

Imports GaldeLio.Common5

''' <summary>
''' This AdditionalContent is registered with this class as owner, so it is a separate property from
''' the one on MediaItemRowView.
''' </summary>
<ContentProperty("AdditionalContent")>
Public Class MediaItemSimpleRowView
    Inherits MediaItemViewBase

#Region "Dependency properties"

    ''' <summary>
    ''' Allows the caller to assign additional content for this control
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly AdditionalContentProperty As DependencyProperty = DependencyProperty.Register(
        "AdditionalContent",
        GetType(Object),
        GetType(MediaItemSimpleRowView),
        New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Allows the caller to assign additional content for this control
    ''' </summary>
    ''' <returns></returns>
    Public Property AdditionalContent As Object
        Get
            Return GetValue(AdditionalContentProperty)
        End Get
        Set(value As Object)
            SetValue(AdditionalContentProperty, value)
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' InitializeComponent loads this view's XAML; the shared settings come from MediaItemViewBase.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

End Class
