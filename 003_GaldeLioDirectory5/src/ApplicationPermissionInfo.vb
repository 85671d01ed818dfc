' Describes one permission that an application area can offer. It is a data contract holding the
' area and permission ids, a description and the name of the permission's value type. The value
' type can be given as a Type or as a string. With EmitDefaultValue False, ids of 0 and strings
' that are Nothing are left out of serialized output.
Imports System.Runtime.Serialization

<DataContract()>
Public Class ApplicationPermissionInfo
    <DataMember(EmitDefaultValue:=False)>
    Public Property AppAreaId As Integer

    <DataMember(EmitDefaultValue:=False)>
    Public Property PermissionId As Integer

    <DataMember(EmitDefaultValue:=False)>
    Public Property Description As String

    <DataMember(EmitDefaultValue:=False)>
    Public Property ValueType As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only the Type's short Name is kept, so GetType(Boolean) is stored as "Boolean". A Nothing
    ''' type leaves ValueType as Nothing.
    ''' </summary>
    Public Sub New(appAreaId As Integer, permissionId As Integer, description As String, valueType As Type)
        Me.AppAreaId = appAreaId
        Me.PermissionId = permissionId
        Me.Description = description
        Me.ValueType = valueType?.Name
    End Sub

    Public Sub New(appAreaId As Integer, permissionId As Integer, description As String, valueTypeString As String)
        Me.AppAreaId = appAreaId
        Me.PermissionId = permissionId
        Me.Description = description
        Me.ValueType = valueTypeString
    End Sub

    ''' <summary>
    ''' ValueType stays Nothing here, so it is not written when serialized.
    ''' </summary>
    <Obsolete("Use new overload with valueType or valueTypeString as well")>
    Public Sub New(appAreaId As Integer, permissionId As Integer, description As String)
        Me.AppAreaId = appAreaId
        Me.PermissionId = permissionId
        Me.Description = description
    End Sub

    ''' <summary>
    ''' Area 5, permission 2 and description "Edit" give "Edit (5-2)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Description} ({AppAreaId}-{PermissionId})"
    End Function
End Class
