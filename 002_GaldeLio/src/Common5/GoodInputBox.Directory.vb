Imports System.Windows
Imports System.Windows.Controls

Namespace Common5

''' <summary>Which characters a GoodInputbox accepts, and how many.</summary>
Public Class GoodInputBoxParams

    Public Enum ValidCharsEnum
        All
        MixedCase
        AlphaNumeric
        Numbers
        NumbersOnly = Numbers
        ''' <summary>Letters, digits, space, '-' and '_': text that is safe in a database name.</summary>
        OnlyDatabaseCharacters
    End Enum

    Public Sub New()
        Me.New(ValidCharsEnum.All)
    End Sub

    ''' <param name="maxLength">0 for no limit.</param>
    Public Sub New(validChars As ValidCharsEnum, Optional maxLength As Integer = 0)
        Me.ValidChars = validChars
        Me.MaxLength = maxLength
    End Sub

    Public Property ValidChars As ValidCharsEnum
    Public Property MaxLength As Integer

    Public Function IsValidChar(c As Char) As Boolean
        Select Case ValidChars
            Case ValidCharsEnum.Numbers : Return Char.IsDigit(c)
            Case ValidCharsEnum.AlphaNumeric : Return Char.IsLetterOrDigit(c) OrElse c = " "c
            Case ValidCharsEnum.OnlyDatabaseCharacters : Return Char.IsLetterOrDigit(c) OrElse " -_".IndexOf(c) >= 0
            Case Else : Return Not Char.IsControl(c)
        End Select
    End Function

End Class

''' <summary>
''' A small dialog asking for one line of text, accepting only the characters its Parameters allow.
''' </summary>
Public Class GoodInputbox
    Inherits Window

    Private ReadOnly _Prompt As New TextBlock With {.Margin = New Thickness(0, 0, 0, 6), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 400}
    Private ReadOnly _Answer As New TextBox With {.MinWidth = 300}

    Public Sub New()
        SizeToContent = SizeToContent.WidthAndHeight
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim ok As New Button With {.Content = "OK", .Width = 75, .Margin = New Thickness(4), .IsDefault = True}
        Dim cancel As New Button With {.Content = "Cancel", .Width = 75, .Margin = New Thickness(4), .IsCancel = True}
        AddHandler ok.Click, Sub() DialogResult = True
        AddHandler _Answer.PreviewTextInput, Sub(sender, e) e.Handled = e.Text.Any(Function(c) Not Parameters.IsValidChar(c))
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
        buttons.Children.Add(ok)
        buttons.Children.Add(cancel)
        Dim panel As New StackPanel With {.Margin = New Thickness(10)}
        panel.Children.Add(_Prompt)
        panel.Children.Add(_Answer)
        panel.Children.Add(buttons)
        Content = panel
        AddHandler Loaded, Sub()
                               _Answer.Focus()
                               _Answer.SelectAll()
                           End Sub
    End Sub

    Public Property Parameters As New GoodInputBoxParams

    Public Property PromptText As String
        Get
            Return _Prompt.Text
        End Get
        Set(value As String)
            _Prompt.Text = value
        End Set
    End Property

    Public Property AnswerText As String
        Get
            Return _Answer.Text
        End Get
        Set(value As String)
            _Answer.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Asks for a line of text, starting from defaultText; answer gets what was entered. Returns
    ''' False when the user cancels.
    ''' </summary>
    Public Shared Function Show(owner As Object, prompt As String, ByRef answer As String, defaultText As String, title As String, params As GoodInputBoxParams) As Boolean
        Dim box As New GoodInputbox With {.Title = title, .PromptText = prompt, .AnswerText = If(defaultText, ""), .Parameters = If(params, New GoodInputBoxParams)}
        box._Answer.MaxLength = box.Parameters.MaxLength
        Dim ownerWindow = If(TryCast(owner, Window), If(TypeOf owner Is DependencyObject, Window.GetWindow(DirectCast(owner, DependencyObject)), Nothing))
        If ownerWindow IsNot Nothing Then box.Owner = ownerWindow Else box.WindowStartupLocation = WindowStartupLocation.CenterScreen
        If box.ShowDialog() <> True Then Return False
        answer = box.AnswerText
        Return True
    End Function

    Public Shared Function Show(prompt As String, ByRef answer As String, defaultText As String, title As String, params As GoodInputBoxParams) As Boolean
        Return Show(Nothing, prompt, answer, defaultText, title, params)
    End Function

End Class

End Namespace
