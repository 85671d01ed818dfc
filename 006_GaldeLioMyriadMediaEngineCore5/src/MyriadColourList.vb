Imports System.Reflection
Imports System.Windows.Media

''' <summary>
''' The colours an attribute's background may be chosen from: the named WPF colours, in name order.
''' </summary>
Public Class MyriadColourList

    Public Shared ReadOnly Property AllColours As List(Of MyriadColour) =
        (From colourProperty In GetType(Colors).GetProperties(BindingFlags.Public Or BindingFlags.Static)
         Order By colourProperty.Name
         Select New MyriadColour(colourProperty.Name, CType(colourProperty.GetValue(Nothing), Color))).ToList()

End Class
