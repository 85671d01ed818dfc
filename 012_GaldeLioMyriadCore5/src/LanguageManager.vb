Imports System.Globalization
Imports System.Windows.Markup

''' <summary>
''' The language the views format their numbers, dates and times in: a view binds its Language to
''' Instance.Language, which is the current culture's (WPF's own default is always en-US).
''' </summary>
Public Class LanguageManager

    Public Shared ReadOnly Property Instance As New LanguageManager

    Public ReadOnly Property Language As XmlLanguage
        Get
            Return XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)
        End Get
    End Property

End Class
