Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Child elements written inside this control in XAML are assigned to AdditionalContent, which is
''' Nothing by default.
''' </summary>
<ContentProperty("AdditionalContent")>
Public Class MediaItemRowView
    Inherits MediaItemViewBase

#Region "Dependency properties"

    ''' <summary>
    ''' Allows the caller to assign additional content for this control
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly AdditionalContentProperty As DependencyProperty = DependencyProperty.Register(
        "AdditionalContent",
        GetType(Object),
        GetType(MediaItemRowView),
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
    ''' The colour, font, image and currency settings are inherited from MediaItemViewBase; only
    ''' this view's XAML is loaded here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

End Class
