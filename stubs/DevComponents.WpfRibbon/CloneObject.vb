' Stand-in for DevComponents.WPF.Controls.CloneObject and its Clone extension (DevComponents WPF
' controls): a deep copy of a settings object through the data contract serializer, so the copy
' shares no objects, and no change-notification listeners, with the original.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

Namespace DevComponents.WPF.Controls

    Public NotInheritable Class CloneObject

        Private Sub New()
        End Sub

        Public Shared Function Clone(Of T)(source As T) As T
            If source Is Nothing Then Return source
            Dim serializer As New DataContractSerializer(source.GetType())
            Using stream As New MemoryStream()
                serializer.WriteObject(stream, source)
                stream.Position = 0
                Return CType(serializer.ReadObject(stream), T)
            End Using
        End Function

    End Class

    ''' <summary>The deep copy as an extension of any object.</summary>
    Public Module CloneObjectExtensions
        <Extension>
        Public Function Clone(Of T)(source As T) As T
            Return CloneObject.Clone(source)
        End Function
    End Module

End Namespace
