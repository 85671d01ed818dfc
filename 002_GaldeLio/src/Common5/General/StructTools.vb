Imports System.Runtime.InteropServices

Namespace Common5
''' <summary>
''' Converts structures with a fixed (marshalled) layout to and from their bytes, as they are
''' stored in binary file headers.
''' </summary>
Public Module StructTools

    Public Function RawSerialize(Of T As Structure)(value As T) As Byte()
        Dim size = Marshal.SizeOf(GetType(T))
        Dim buffer = Marshal.AllocHGlobal(size)
        Try
            Marshal.StructureToPtr(value, buffer, False)
            Dim bytes(size - 1) As Byte
            Marshal.Copy(buffer, bytes, 0, size)
            Return bytes
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
    End Function

    ''' <summary>The structure held in bytes from offset on.</summary>
    Public Function RawDeserialize(Of T As Structure)(bytes As Byte(), offset As Integer) As T
        Dim size = Marshal.SizeOf(GetType(T))
        If bytes Is Nothing OrElse offset < 0 OrElse bytes.Length - offset < size Then
            Throw New ArgumentException($"{size} bytes are needed from offset {offset} to read a {GetType(T).Name}.", NameOf(bytes))
        End If
        Dim buffer = Marshal.AllocHGlobal(size)
        Try
            Marshal.Copy(bytes, offset, buffer, size)
            Return Marshal.PtrToStructure(Of T)(buffer)
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
    End Function

End Module
End Namespace
