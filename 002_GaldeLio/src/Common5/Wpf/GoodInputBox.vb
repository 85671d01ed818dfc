Namespace Common5
''' <summary>Which characters a GoodInputBox accepts, and how many.</summary>
Public Class GoodInputBoxParams
    ''' <summary>
    ''' Each member picks one branch of IsAllowed. All, and any undefined value, accept every
    ''' character.
    ''' </summary>
    Public Enum ValidCharsEnum
        All
        ''' <summary>Digits only.</summary>
        NumbersOnly
        ''' <summary>Digits, sign and decimal separators.</summary>
        Numbers
        ''' <summary>Letters, digits and spaces.</summary>
        AlphaNumeric
        ''' <summary>Letters of either case, digits, spaces, "-", "_" and ".".</summary>
        MixedCase
        ''' <summary>Anything but the characters that break SQL text: ' " ; [ ] %.</summary>
        OnlyDatabaseCharacters
    End Enum

    Public Sub New()
    End Sub

    ''' <summary>
    ''' maxLength defaults to 0, which means no limit, because it is passed straight to
    ''' TextBox.MaxLength.
    ''' </summary>
    Public Sub New(validChars As ValidCharsEnum, Optional maxLength As Integer = 0)
        Me.ValidChars = validChars
        Me.MaxLength = maxLength
    End Sub

    Public Property ValidChars As ValidCharsEnum = ValidCharsEnum.All
    ''' <summary>The longest answer allowed; 0 for no limit.</summary>
    Public Property MaxLength As Integer

    ''' <summary>
    ''' IsAllowed judges a single character, not the whole answer. Under Numbers, "1-2,3" passes
    ''' character by character because format is never checked. Char.IsDigit also accepts Unicode
    ''' decimal digits outside 0-9.
    ''' </summary>
    Public Function IsAllowed(c As Char) As Boolean
        Select Case ValidChars
            Case ValidCharsEnum.NumbersOnly : Return Char.IsDigit(c)
            Case ValidCharsEnum.Numbers : Return Char.IsDigit(c) OrElse "+-.,".IndexOf(c) >= 0
            Case ValidCharsEnum.AlphaNumeric : Return Char.IsLetterOrDigit(c) OrElse c = " "c
            Case ValidCharsEnum.MixedCase : Return Char.IsLetterOrDigit(c) OrElse " -_.".IndexOf(c) >= 0
            ' OnlyDatabaseCharacters works by exclusion, so letters, spaces and symbols outside '
            ' " ; [ ] % all pass.
            Case ValidCharsEnum.OnlyDatabaseCharacters : Return "'"";[]%".IndexOf(c) < 0
            Case Else : Return True
        End Select
    End Function
End Class

''' <summary>
''' A dialog asking the user for one line of text, accepting only the characters its Parameters
''' allow.
''' </summary>
Public Class GoodInputBox
    Inherits Window

    ''' <summary>
    ''' The prompt is capped at 400 wide and wraps, so SizeToContent grows the dialog in height
    ''' rather than width.
    ''' </summary>
    Private ReadOnly _Prompt As New TextBlock With {.Margin = New Thickness(8), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 400}
    Private ReadOnly _Answer As New TextBox With {.Margin = New Thickness(8, 0, 8, 8), .MinWidth = 300}

    Public Sub New()
        SizeToContent = SizeToContent.WidthAndHeight
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim okButton As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(4)}
        Dim cancelButton As New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75, .Margin = New Thickness(4)}
        ' Setting DialogResult closes the dialog with True. Cancel, marked IsCancel, closes it
        ' with False, as does Escape.
        AddHandler okButton.Click, Sub() DialogResult = True
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(4)}
        buttons.Children.Add(okButton)
        buttons.Children.Add(cancelButton)
        Dim layout As New StackPanel
        layout.Children.Add(_Prompt)
        layout.Children.Add(_Answer)
        layout.Children.Add(buttons)
        Content = layout
        ' Typed input is blocked when any of its characters fails the check. Parameters is read on
        ' every keystroke, so replacing it later takes effect at once. Text set through AnswerText
        ' is not checked.
        AddHandler _Answer.PreviewTextInput, Sub(sender, e) e.Handled = Not e.Text.All(AddressOf Parameters.IsAllowed)
        ' Selecting all on load means the first keystroke replaces the default answer instead of
        ' appending to it.
        AddHandler Loaded, Sub()
                               _Answer.SelectAll()
                               _Answer.Focus()
                           End Sub
    End Sub

    ''' <summary>
    ''' The field starts with default parameters, and the setter turns Nothing into a new instance,
    ''' so the filter above never sees Nothing.
    ''' </summary>
    Private _Parameters As New GoodInputBoxParams
    Public Property Parameters As GoodInputBoxParams
        Get
            Return _Parameters
        End Get
        Set(value As GoodInputBoxParams)
            _Parameters = If(value, New GoodInputBoxParams)
            ' The limit is copied into the text box only when Parameters is assigned. Changing
            ' MaxLength on the same object afterwards has no effect.
            _Answer.MaxLength = _Parameters.MaxLength
        End Set
    End Property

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

    Public Overloads Shared Function Show(prompt As String, ByRef answer As String, defaultAnswer As String, title As String, parameters As GoodInputBoxParams) As Boolean
        ' Without an owner, the dialog opens centred on the screen.
        Return Show(Nothing, prompt, answer, defaultAnswer, title, parameters)
    End Function

    ''' <summary>Asks for an answer in a dialog owned by owner's window; returns True (with the answer) when OK was chosen.</summary>
    Public Overloads Shared Function Show(owner As Object, prompt As String, ByRef answer As String, defaultAnswer As String, title As String, parameters As GoodInputBoxParams) As Boolean
        ' Parameters is assigned first in the initializer, so MaxLength is in force before the
        ' default answer is set.
        Dim dialog As New GoodInputBox With {.Parameters = parameters, .PromptText = prompt, .AnswerText = defaultAnswer, .Title = title}
        ' A Window is used directly, and any other DependencyObject, such as a button, resolves to
        ' the window that contains it. Any other owner, or an element not in a window, gives
        ' Nothing.
        Dim ownerWindow = If(TryCast(owner, Window), If(TypeOf owner Is DependencyObject, Window.GetWindow(DirectCast(owner, DependencyObject)), Nothing))
        If ownerWindow IsNot Nothing Then dialog.Owner = ownerWindow Else dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        ' On cancel, answer is left untouched, so the caller's variable keeps its earlier value.
        If dialog.ShowDialog() <> True Then Return False
        answer = dialog.AnswerText
        Return True
    End Function
End Class
End Namespace
