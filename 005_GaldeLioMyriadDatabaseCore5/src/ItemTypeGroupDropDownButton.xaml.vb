Imports System.Windows

Imports GaldeLio.Common5

''' <summary>
''' Options is registered without metadata, so it is Nothing until assigned and no callback runs
''' when it changes.
''' </summary>
Public Class ItemTypeGroupDropDownButton
#Region "Dependency Properties"

    ''' <summary>
    ''' Contains the options for the control
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly OptionsProperty As DependencyProperty = DependencyProperty.Register(
        "Options",
        GetType(ItemTypeGroupDropDownButtonOptions),
        GetType(ItemTypeGroupDropDownButton))

    ''' <summary>
    ''' Contains the options for the control
    ''' </summary>
    ''' <returns></returns>
    Public Property Options As ItemTypeGroupDropDownButtonOptions
        Get
            ' GetValue returns Object, so this return relies on an implicit narrowing conversion
            ' to the options type.
            Return GetValue(OptionsProperty)
        End Get
        Set(value As ItemTypeGroupDropDownButtonOptions)
            SetValue(OptionsProperty, value)
        End Set
    End Property

#End Region

End Class
