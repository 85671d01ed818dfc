' Holds one metadata entry of a media item, made of a type, an index, a state, an integer value
' and a string value. Each setter raises PropertyChanged only when the value differs. The Xml
' property writes the entry as a mediaInfo element with the type and index as attributes. SetXml
' reads such an element back through the setters, so each field that changes raises its own
' notification.
Imports System.ComponentModel

''' <summary> Metadata entry for a media item </summary>
Public Class MediaItemInfo
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _InfoType As InfoTypeEnum
    Private _InfoIndex As Integer
    Private _InfoState As Integer
    Private _Value As Integer
    Private _StringValue As String

    Public Property InfoType As InfoTypeEnum
        Get
            Return _InfoType
        End Get
        Set(ByVal value As InfoTypeEnum)
            If Not _InfoType.Equals(value) Then
                _InfoType = value
                NotifyPropertyChanged("InfoType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Either straight index, or mediaID of related item if type=commandText
    ''' </summary>
    Public Property InfoIndex As Integer
        Get
            Return _InfoIndex
        End Get
        Set(ByVal value As Integer)
            If Not _InfoIndex.Equals(value) Then
                _InfoIndex = value
                NotifyPropertyChanged("InfoIndex")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Primarily for InfoText,
    ''' a state of 1 can be interpreted as lockedFromUserChanges
    ''' </summary>
    Public Property InfoState As Integer
        Get
            Return _InfoState
        End Get
        Set(ByVal value As Integer)
            If Not _InfoState.Equals(value) Then
                _InfoState = value
                NotifyPropertyChanged("InfoState")
            End If
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return _Value
        End Get
        Set(ByVal value As Integer)
            If Not _Value.Equals(value) Then
                _Value = value
                NotifyPropertyChanged("Value")
            End If
        End Set
    End Property

    Public Property StringValue As String
        Get
            Return _StringValue
        End Get
        Set(ByVal value As String)
            ' A backing field of Nothing always counts as a change, so even assigning Nothing over
            ' Nothing raises PropertyChanged.
            If _StringValue Is Nothing OrElse Not _StringValue.Equals(value) Then
                _StringValue = value
                NotifyPropertyChanged("StringValue")
            End If
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' These constructors write the backing fields directly, so no PropertyChanged event fires
    ''' while an entry is being built.
    ''' </summary>
    Public Sub New(ByVal newType As InfoTypeEnum, ByVal newIndex As Integer)
        _InfoType = newType
        _InfoIndex = newIndex
    End Sub
    Public Sub New(ByVal newType As InfoTypeEnum, ByVal newIndex As Integer, ByVal newValue As Integer)
        _InfoType = newType
        _InfoIndex = newIndex
        _Value = newValue
    End Sub
    Public Sub New(ByVal newType As InfoTypeEnum, ByVal newIndex As Integer, ByVal newStringValue As String)
        _InfoType = newType
        _InfoIndex = newIndex
        _StringValue = newStringValue
    End Sub

    Public ReadOnly Property Xml As System.Xml.Linq.XElement
        Get
            ' The type is written as the member name, for example CommandText, which SetXml parses
            ' back. State and value are left out when they are zero, stringValue is left out when
            ' blank, and an embedded Nothing adds no child.
            Dim infoX = <mediaInfo type=<%= _InfoType.ToString %> index=<%= InfoIndex.ToString %>>
                                <%= If(_InfoState.Equals(0), Nothing, XmlFn.ToXElement(_InfoState, "state")) %>
                                <%= If(_Value.Equals(0), Nothing, XmlFn.ToXElement(_Value, "value")) %>
                                <%= If(String.IsNullOrWhiteSpace(_StringValue), Nothing, XmlFn.ToXElementCData(_StringValue, "stringValue")) %>
                            </mediaInfo>
            Return infoX
        End Get
    End Property

    Public Function SetXml(infoX As System.Xml.Linq.XElement) As Boolean
        Dim newInfoType As InfoTypeEnum
        Dim newInfoIndex As Integer
        Dim newInfoState As Integer
        Dim newValue As Integer
        Dim newStringValue As String

        If infoX Is Nothing Then Return False

        Try
            ' TryParse also accepts a numeric string, for example 4097 gives CommandText (&H1001).
            ' A type that does not parse leaves InfoType as it was and reading continues.
            If System.Enum.TryParse(Of InfoTypeEnum)(infoX.@type, newInfoType) Then
                Me.InfoType = newInfoType
            End If
        Catch ex As Exception
            Return False
        End Try

        Try
            ' Val takes the leading number, so "12abc" gives 12, and a missing or non-numeric
            ' attribute gives 0. CInt throws on overflow, and the empty Catch then leaves
            ' InfoIndex unchanged.
            newInfoIndex = CInt(Val(infoX.@index))
            Me.InfoIndex = newInfoIndex
        Catch ex As Exception
        End Try

        ' These three fields are always assigned, with 0 and an empty string passed as defaults,
        ' while type and index are assigned only when they parse.
        newInfoState = XmlFn.ReadSettingFromXml(Of Integer)(infoX, "state", 0)
        newValue = XmlFn.ReadSettingFromXml(Of Integer)(infoX, "value", 0)
        newStringValue = XmlFn.ReadSettingFromXml(infoX, "stringValue", "")

        Me.InfoState = newInfoState
        Me.Value = newValue
        Me.StringValue = newStringValue

        Return True
    End Function


    ''' <summary>
    ''' Types are stored in XML by member name, so renaming a member stops existing elements from
    ''' parsing into it.
    ''' </summary>
    Public Enum InfoTypeEnum
        MediaListMember = &H1
        CommandText = &H1001
        NowPlayingUpdate = &H2001
    End Enum
End Class
