Imports System.Runtime.Serialization

''' <summary>
''' The state of a station's split manager and its split players, as shown to the user and sent
''' to remote playout views. Two statuses are equal when every value is.
''' </summary>
<DataContract>
Public Class SplitStatus

    <DataMember> Public Property IsConnected As Boolean
    <DataMember> Public Property NumberLocalSplits As Integer
    <DataMember> Public Property NumberRemoteSplits As Integer
    <DataMember> Public Property NumberConnectedRemoteSplits As Integer
    ''' <summary>This computer plays its splits for a remote master</summary>
    <DataMember> Public Property HasRemoteMaster As Boolean
    <DataMember> Public Property IsRemoteMasterConnected As Boolean

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, SplitStatus)
        If other Is Nothing Then Return False
        Return IsConnected = other.IsConnected AndAlso
            NumberLocalSplits = other.NumberLocalSplits AndAlso
            NumberRemoteSplits = other.NumberRemoteSplits AndAlso
            NumberConnectedRemoteSplits = other.NumberConnectedRemoteSplits AndAlso
            HasRemoteMaster = other.HasRemoteMaster AndAlso
            IsRemoteMasterConnected = other.IsRemoteMasterConnected
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return (NumberLocalSplits * 397) Xor (NumberRemoteSplits * 31) Xor NumberConnectedRemoteSplits Xor If(IsConnected, 1 << 20, 0)
    End Function

    Public Overrides Function ToString() As String
        Return $"Connected:{IsConnected}, local:{NumberLocalSplits}, remote:{NumberConnectedRemoteSplits}/{NumberRemoteSplits}, master:{If(HasRemoteMaster, If(IsRemoteMasterConnected, "connected", "not connected"), "none")}"
    End Function
End Class

