' Turns a player's current section value into a brush looked up by key in the application
' resources, for one-way WPF bindings. The incoming enum is matched to CurrentSectionEnum by
' member name, and each named section maps to its own Player...Brush resource. Unknown yields
' Nothing, and any other outcome yields DependencyProperty.UnsetValue so that the binding falls
' back.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Globalization
Imports GaldeLio.Common5

Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayerState

Public Class PlayerSectionToBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        'Make sure the value isn't null, is defined, and can be converted to a enum
        If value Is Nothing Then
            Return DependencyProperty.UnsetValue
        ElseIf Not [Enum].IsDefined(value.GetType(), value) Then
            Return DependencyProperty.UnsetValue
        End If

        'Convert the value to the specific enum type
        Dim intValue = [Enum].Parse(value.GetType(), value.ToString)
        ' Parse returns the boxed enum, whose ToString is its member name, so TryParse below
        ' matches by name: any enum type with a member named MainSection maps to
        ' CurrentSectionEnum.MainSection.
        Dim currentSection As CurrentSectionEnum = 0
        'If so, we're successful
        If [Enum].TryParse(intValue.ToString(), currentSection) Then
            Select Case currentSection
                Case CurrentSectionEnum.PreIntro
                    ' FindResource searches the application's resources, so Application.Current
                    ' must exist when the converter runs; a Nothing brush drops out of the Select
                    ' to UnsetValue.
                    Dim PreIntroBrush As Brush = Application.Current.FindResource("PlayerPreIntroBrush")
                    If Not PreIntroBrush Is Nothing Then
                        Return PreIntroBrush
                    End If
                Case CurrentSectionEnum.DuringIntro
                    Dim DuringIntroBrush As Brush = Application.Current.FindResource("PlayerDuringIntroBrush")
                    If Not DuringIntroBrush Is Nothing Then
                        Return DuringIntroBrush
                    End If
                Case CurrentSectionEnum.MainSection
                    Dim MainSectionBrush As Brush = Application.Current.FindResource("PlayerMainSectionBrush")
                    If Not MainSectionBrush Is Nothing Then
                        Return MainSectionBrush
                    End If
                Case CurrentSectionEnum.PreExtroFirstStage
                    Dim PreExtroFirstStageBrush As Brush = Application.Current.FindResource("PlayerPreExtroFirstStageBrush")
                    If Not PreExtroFirstStageBrush Is Nothing Then
                        Return PreExtroFirstStageBrush
                    End If
                Case CurrentSectionEnum.PreExtroSecondStage
                    Dim PreExtroSecondStageBrush As Brush = Application.Current.FindResource("PlayerPreExtroSecondStageBrush")
                    If Not PreExtroSecondStageBrush Is Nothing Then
                        Return PreExtroSecondStageBrush
                    End If
                Case CurrentSectionEnum.PostExtro
                    Dim PostExtroBrush As Brush = Application.Current.FindResource("PlayerPostExtroBrush")
                    If Not PostExtroBrush Is Nothing Then
                        Return PostExtroBrush
                    End If
                ' Nothing lets the target take a null brush, unlike UnsetValue, which makes the
                ' binding use its FallbackValue or the property's default.
                Case CurrentSectionEnum.Unknown
                    Return Nothing
            End Select
        End If
        'We didn't convert
        Return DependencyProperty.UnsetValue
    End Function

    ''' <summary>
    ''' One-way only: UnsetValue tells WPF that no value is produced when pushing from the target
    ''' back to the source.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        'We are not converting back
        Return DependencyProperty.UnsetValue
    End Function
End Class
