' Stand-in for the Xceed Extended WPF Toolkit's TimeItem (not served on NuGet): one time of day in a
' TimePicker's list, with the text it shows.
Namespace Xceed.Wpf.Toolkit

    Public Class TimeItem

        Public Sub New(display As String, time As TimeSpan)
            Me.Display = display
            Me.Time = time
        End Sub

        Public Property Display As String
        Public Property Time As TimeSpan

        Public Overrides Function ToString() As String
            Return Display
        End Function

    End Class

End Namespace
