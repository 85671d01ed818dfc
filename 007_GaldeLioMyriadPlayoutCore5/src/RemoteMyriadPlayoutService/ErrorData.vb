' Carries an error from the remote playout service as a data contract, holding a reason that is
' always serialized and an optional detail that is left out when unset; both are set only through
' the constructors, since their setters are private.
Imports System.Runtime.Serialization

Namespace RemoteMyriadPlayoutService
    <DataContract()>
    Public Class ErrorData

        Private _Reason As String = ""
        ''' <summary>
        ''' Required during deserialization, so incoming data that lacks "reason" is rejected.
        ''' </summary>
        <DataMember(Name:="reason", IsRequired:=True, EmitDefaultValue:=True, Order:=0)>
        Public Property Reason As String
            Get
                Return _Reason
            End Get
            Private Set(ByVal value As String)
                ' Still lets Nothing replace an existing value, because Equals(Nothing) returns
                ' False.
                If _Reason Is Nothing OrElse Not _Reason.Equals(value) Then
                    _Reason = value
                End If
            End Set
        End Property

        Private _DetailedInformation As String
        ''' <summary>
        ''' The one-argument constructor leaves this as Nothing, so it is then left out of the
        ''' serialized output.
        ''' </summary>
        <DataMember(Name:="detailedInformation", IsRequired:=False, EmitDefaultValue:=False, Order:=2)>
        Public Property DetailedInformation As String
            Get
                Return _DetailedInformation
            End Get
            Private Set(ByVal value As String)
                If _DetailedInformation Is Nothing OrElse Not _DetailedInformation.Equals(value) Then
                    _DetailedInformation = value
                End If
            End Set
        End Property

        Public Sub New(ByVal reason As String)
            Me.Reason = reason
        End Sub

        Public Sub New(ByVal reason As String, ByVal detailedInformation As String)
            Me.Reason = reason
            Me.DetailedInformation = detailedInformation
        End Sub
    End Class
End Namespace
