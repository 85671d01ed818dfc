Imports System.Runtime.CompilerServices

Namespace Common5
Partial Public Module XmlFn
    ''' <summary>
    ''' The first child element with this local name, whatever its namespace (feeds that put their
    ''' elements in a default namespace, such as the Wikipedia search suggestions); Nothing when
    ''' there is none.
    ''' </summary>
    <Extension>
    Public Function ElementAnyNs(parent As XElement, localName As String) As XElement
        Return parent?.Elements.FirstOrDefault(Function(e) e.Name.LocalName = localName)
    End Function
End Module
End Namespace
