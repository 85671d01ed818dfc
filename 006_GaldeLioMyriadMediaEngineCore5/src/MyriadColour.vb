Imports System.Windows.Media

''' <summary>
''' A colour offered for an attribute's background, with the name it is shown under.
''' </summary>
Public Class MyriadColour

    Public Sub New(name As String, color As Color)
        Me.Name = name
        Me.Color = color
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Color As Color

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
