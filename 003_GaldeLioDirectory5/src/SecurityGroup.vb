Imports System.Runtime.Serialization

''' <summary>
''' A Directory Security Group; contacts belong to one through Contact.SecurityGroup.
''' </summary>
<DataContract()>
<DebuggerDisplay("Ref:{Reference}, Name:'{Description}'")>
Public Class SecurityGroup

    <DataMember()>
    Public Property Reference As Integer

    <DataMember()>
    Public Property ParentReference As Integer

    <DataMember()>
    Public Property SortKey As Integer

    <DataMember()>
    Public Property Description As String = ""

    ''' <summary>Number of contacts in the group, as read with the group.</summary>
    <DataMember()>
    Public Property MemberCount As Integer

    ''' <summary>The group's name is its Description.</summary>
    Public ReadOnly Property Name As String
        Get
            Return Description
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Description
    End Function

End Class
