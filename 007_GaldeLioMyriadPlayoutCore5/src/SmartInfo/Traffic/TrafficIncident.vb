' Describes one traffic incident as a data-contract object that WPF views can bind to. Each setter
' compares the new value with the stored one and raises PropertyChanged only on a change. The
' setters of HeadlinePrefix, AdditionalInformation and Diversion also raise the matching Has*
' property, since those read-only flags are computed from the same fields and have no setter of
' their own. With EmitDefaultValue off, members still at their default are left out of serialized
' data.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Windows.Media

Namespace SmartInfo.Traffic
<DataContract(), DebuggerDisplay("{Headline}")> _
Public Class TrafficIncident
    Implements INotifyPropertyChanged

    '''<summary>Implement property change notification mechanism.</summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>Provide a method to raise the event.</summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Enum TypeEnum
        Road
        Roadworks
        ''' <summary>
        ''' The Description attribute carries spaced display text for this member, whose name alone
        ''' reads PublicTransport.
        ''' </summary>
        <Description("Public Transport")>
        PublicTransport
        [Event]
        Alert
    End Enum

    ''' <summary>
    ''' Order matters: values run from Other (0) to Essential (5), so sorting by Priority
    ''' Descending, as TrafficReport does, puts Essential first, and an unset priority reads as
    ''' Other.
    ''' </summary>
    Public Enum PriorityEnum
        Other
        Information
        Routine
        Important
        Urgent
        Essential
    End Enum

#Region "Properties"

    ''' <summary>Unique identifier</summary>
    Private _ID As String
    <DataMember(EmitDefaultValue:=False)> _
    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(value As String)
            ' While the field is Nothing, any assignment is stored and raises the event, even when
            ' value is also Nothing. Otherwise String.Equals compares ordinally and
            ' case-sensitively, so replacing "a" with "A" notifies.
            If _ID Is Nothing OrElse Not _ID.Equals(value) Then
                _ID = value
                NotifyPropertyChanged("ID")
            End If
        End Set
    End Property

    ''' <summary>When first issued; UTC</summary>
    Private _FirstIssuedDateUtc As Date
    <DataMember(EmitDefaultValue:=False)> _
    Public Property FirstIssuedDateUtc() As Date
        Get
            Return _FirstIssuedDateUtc
        End Get
        Set(value As Date)
            ' Date.Equals compares ticks only, so a value with the same ticks but a different Kind
            ' counts as equal and raises nothing.
            If Not _FirstIssuedDateUtc.Equals(value) Then
                _FirstIssuedDateUtc = value
                NotifyPropertyChanged("FirstIssuedDateUtc")
            End If
        End Set
    End Property

    ''' <summary>When last updated; UTC</summary>
    Private _LastUpdatedUtc As Date
    <DataMember(EmitDefaultValue:=False)> _
    Public Property LastUpdatedUtc() As Date
        Get
            Return _LastUpdatedUtc
        End Get
        Set(value As Date)
            If Not _LastUpdatedUtc.Equals(value) Then
                _LastUpdatedUtc = value
                NotifyPropertyChanged("LastUpdatedUtc")
            End If
        End Set
    End Property

    Private _Type As TypeEnum
    ''' <summary>
    ''' Road is value 0, the default, so a Road incident is omitted when serialized and reads back
    ''' as Road anyway.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)> _
    Public Property Type() As TypeEnum
        Get
            Return _Type
        End Get
        Set(value As TypeEnum)
            If Not _Type.Equals(value) Then
                _Type = value
                NotifyPropertyChanged("Type")
            End If
        End Set
    End Property

    Private _Priority As PriorityEnum
    <DataMember(EmitDefaultValue:=False)> _
    Public Property Priority() As PriorityEnum
        Get
            Return _Priority
        End Get
        Set(value As PriorityEnum)
            If Not _Priority.Equals(value) Then
                _Priority = value
                NotifyPropertyChanged("Priority")
            End If
        End Set
    End Property

    Private _Headline As String
    <DataMember(EmitDefaultValue:=False)> _
    Public Property Headline() As String
        Get
            Return _Headline
        End Get
        Set(value As String)
            If _Headline Is Nothing OrElse Not _Headline.Equals(value) Then
                _Headline = value
                NotifyPropertyChanged("Headline")
            End If
        End Set
    End Property

    Private _HeadlinePrefix As String
    <DataMember(EmitDefaultValue:=False)> _
    Public Property HeadlinePrefix() As String
        Get
            Return _HeadlinePrefix
        End Get
        Set(value As String)
            If _HeadlinePrefix Is Nothing OrElse Not _HeadlinePrefix.Equals(value) Then
                _HeadlinePrefix = value
                NotifyPropertyChanged("HeadlinePrefix")
                ' HasHeadlinePrefix is computed from this field, so bindings to it are told to
                ' re-read it.
                NotifyPropertyChanged("HasHeadlinePrefix")
            End If
        End Set
    End Property
    Public ReadOnly Property HasHeadlinePrefix As Boolean
        Get
            ' VB string comparison treats Nothing as "", so both give False, while a prefix of
            ' only spaces gives True, unlike the IsNullOrWhiteSpace tests in
            ' HasAdditionalInformation and HasDiversion.
            Return _HeadlinePrefix > ""
        End Get
    End Property

    Private _HeadlinePrefixForeColor As Color?
    <DataMember(EmitDefaultValue:=False)> _
    Public Property HeadlinePrefixForeColor() As Color?
        Get
            Return _HeadlinePrefixForeColor
        End Get
        Set(value As Color?)
            ' While no colour is stored, any assignment, Nothing included, raises the event. Once
            ' a colour is set, Nullable.Equals raises it only when the colour changes or the value
            ' is cleared.
            If Not _HeadlinePrefixForeColor.HasValue OrElse Not _HeadlinePrefixForeColor.Equals(value) Then
                _HeadlinePrefixForeColor = value
                NotifyPropertyChanged("HeadlinePrefixForeColor")
            End If
        End Set
    End Property

    Private _HeadlinePrefixBackColor As Color? = Nothing
    <DataMember(EmitDefaultValue:=False)> _
    Public Property HeadlinePrefixBackColor() As Color?
        Get
            Return _HeadlinePrefixBackColor
        End Get
        Set(value As Color?)
            If Not _HeadlinePrefixBackColor.HasValue OrElse Not _HeadlinePrefixBackColor.Equals(value) Then
                _HeadlinePrefixBackColor = value
                NotifyPropertyChanged("HeadlinePrefixBackColor")
            End If
        End Set
    End Property

    Private _MainText As String
    <DataMember(EmitDefaultValue:=False)> _
    Public Property MainText() As String
        Get
            Return _MainText
        End Get
        Set(value As String)
            If _MainText Is Nothing OrElse Not _MainText.Equals(value) Then
                _MainText = value
                NotifyPropertyChanged("MainText")
            End If
        End Set
    End Property

    Private _AdditionalInformation As String
    <DataMember(EmitDefaultValue:=False)> _
    Public Property AdditionalInformation() As String
        Get
            Return _AdditionalInformation
        End Get
        Set(value As String)
            If _AdditionalInformation Is Nothing OrElse Not _AdditionalInformation.Equals(value) Then
                _AdditionalInformation = value
                NotifyPropertyChanged("AdditionalInformation")
                NotifyPropertyChanged("HasAdditionalInformation")
            End If
        End Set
    End Property
    Public ReadOnly Property HasAdditionalInformation As Boolean
        Get
            ' Whitespace-only text counts as absent; for example, "  " gives False.
            Return Not String.IsNullOrWhiteSpace(_AdditionalInformation)
        End Get
    End Property

    Private _Diversion As String
    <DataMember(EmitDefaultValue:=False)> _
    Public Property Diversion() As String
        Get
            Return _Diversion
        End Get
        Set(value As String)
            If _Diversion Is Nothing OrElse Not _Diversion.Equals(value) Then
                _Diversion = value
                NotifyPropertyChanged("Diversion")
                NotifyPropertyChanged("HasDiversion")
            End If
        End Set
    End Property
    Public ReadOnly Property HasDiversion As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(_Diversion)
        End Get
    End Property

#End Region

End Class
End Namespace
