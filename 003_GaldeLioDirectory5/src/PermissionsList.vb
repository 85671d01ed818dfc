Imports System.Runtime.Serialization

''' <summary>
''' The permissions of a contact or Security Group, each keyed by application area and permission
''' id, with its value held as text.
''' </summary>
<DataContract()>
Public Class PermissionsList

    <DataMember()>
    Public Property Items As New List(Of Permission)

    Public Function Find(appAreaId As Integer, permissionId As Integer) As Permission
        Return Items.FirstOrDefault(Function(p) p.AppAreaId = appAreaId AndAlso p.PermissionId = permissionId)
    End Function

    ''' <summary>
    ''' Returns the stored value converted to T, or defaultValue when the permission is not held
    ''' or its text does not convert (enums are read from their name or number).
    ''' </summary>
    Public Function GetPermissionData(Of T)(appAreaId As Integer, permissionId As Integer, defaultValue As T) As T
        Dim item As Permission = Find(appAreaId, permissionId)
        If item Is Nothing OrElse item.Data Is Nothing Then Return defaultValue
        Try
            If GetType(T).IsEnum Then Return CType([Enum].Parse(GetType(T), item.Data, True), T)
            Return CType(Convert.ChangeType(item.Data, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Sets the value of a permission. A permission that is not yet held is only added when its
    ''' value differs from the default, since reading it back gives the default anyway. Changing an
    ''' inherited permission makes it the contact's own.
    ''' </summary>
    Public Sub SetPermissionData(appAreaId As Integer, permissionId As Integer, data As String, defaultData As String)
        Dim item As Permission = Find(appAreaId, permissionId)
        If item Is Nothing Then
            If String.Equals(data, defaultData, StringComparison.InvariantCultureIgnoreCase) Then Return
            Items.Add(New Permission(appAreaId, permissionId, data))
        ElseIf Not String.Equals(item.Data, data) Then
            item.Data = data
            item.IsInheritedFromSecurityGroup = False
        End If
    End Sub

End Class
