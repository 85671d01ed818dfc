Imports System.Windows.Media

''' <summary>
''' The colours the playout's windows share: the default background runs from the gradient start
''' colour at the top to the gradient colour at the bottom.
''' </summary>
Public NotInheritable Class MyriadContromat

    Private Sub New()
    End Sub

    ''' <summary>The top of the default background.</summary>
    Public Shared ReadOnly Property DefaultGradientStartColor As Color = Color.FromRgb(&HF7, &HF9, &HFB)

    ''' <summary>The bottom of the default background.</summary>
    Public Shared ReadOnly Property DefaultGradientColor As Color = Color.FromRgb(&HD6, &HDC, &HE4)

End Class
