Imports System.Windows
Imports System.Windows.Markup

''' <summary>
''' Content a host writes inside a LogView element (LogWindow puts its mini players there) is shown
''' below the log rather than in place of it.
''' </summary>
<ContentProperty("HostedContent")>
Partial Public Class LogView

    Public Shared ReadOnly HostedContentProperty As DependencyProperty =
        DependencyProperty.Register("HostedContent", GetType(Object), GetType(LogView), New PropertyMetadata(Nothing))

    Public Property HostedContent As Object
        Get
            Return GetValue(HostedContentProperty)
        End Get
        Set(value As Object)
            SetValue(HostedContentProperty, value)
        End Set
    End Property

End Class
