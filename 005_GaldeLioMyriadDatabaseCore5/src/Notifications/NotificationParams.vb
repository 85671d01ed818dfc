' Holds notification text at three levels that fall back on each other: SimpleText to LongText,
' LongText to Title, and Title to FallbackInformation. Readers get the most specific text that was
' set. Stored texts can be templates filled once by String.Format arguments, and CopyFrom
' duplicates the raw fields.
Namespace Notifications
Public Class NotificationParams
    Public Property Title As String
        Get
            ' In VB string comparison Nothing equals "", so both a null title and an empty title
            ' fall through to FallbackInformation.
            If _Title > "" Then Return _Title Else Return FallbackInformation
        End Get
        Set(value As String)
            If _Title Is Nothing OrElse Not _Title.Equals(value) Then
                _Title = value
            End If
        End Set
    End Property
    Private _Title As String


    Public Property SimpleText As String
        Get
            If _SimpleText > "" Then Return _SimpleText Else Return LongText
        End Get
        Set(value As String)
            If _SimpleText Is Nothing OrElse Not _SimpleText.Equals(value) Then
                _SimpleText = value
            End If
        End Set
    End Property
    Private _SimpleText As String


    Public Property LongText As String
        Get
            If _LongText > "" Then Return _LongText Else Return Title
        End Get
        Set(value As String)
            If _LongText Is Nothing OrElse Not _LongText.Equals(value) Then
                _LongText = value
            End If
        End Set
    End Property
    Private _LongText As String


    Public Property FallbackInformation As String


    ''' <summary>
    ''' Formats only the raw fields, never the fallback results, so each text is formatted once;
    ''' e.g. Title "Disk {0} low" with "C" becomes "Disk C low". String.Format throws
    ''' FormatException when a placeholder index exceeds the parameters, and a second call formats
    ''' the already filled text again.
    ''' </summary>
    Public Sub ProcessParameters(ParamArray parameters() As String)
        If parameters.Count > 0 Then
            If _Title > "" Then
                _Title = String.Format(_Title, parameters)
            End If
            If _LongText > "" Then
                _LongText = String.Format(_LongText, parameters)
            End If
            If _SimpleText > "" Then
                _SimpleText = String.Format(_SimpleText, parameters)
            End If
            If Me.FallbackInformation > "" Then
                Me.FallbackInformation = String.Format(Me.FallbackInformation, parameters)
            End If
        End If
    End Sub

    Public Function IsMissingText() As Boolean
        ' Through the fallback chain this is true only when none of the three resolves to visible
        ' text, down to FallbackInformation.
        Return String.IsNullOrWhiteSpace(Title) And String.IsNullOrWhiteSpace(LongText) And String.IsNullOrWhiteSpace(SimpleText)
    End Function

    Friend Sub CopyFrom(original As NotificationParams)
        If original IsNot Nothing Then
            With original
                ' Copies backing fields rather than getters, so unset levels stay unset in the
                ' copy and still fall back.
                _Title = ._Title
                _SimpleText = ._SimpleText
                _LongText = ._LongText
                Me.FallbackInformation = .FallbackInformation
            End With
        End If
    End Sub
End Class
End Namespace
