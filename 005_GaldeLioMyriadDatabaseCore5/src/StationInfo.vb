' Holds one station's identity and settings as an object that views can bind to. Setters compare
' the new value with the stored field and raise PropertyChanged when it differs. They also raise
' notifications for the read-only properties computed from them, such as FamilyStationId, which
' resolves a child station to its parent's id. ToString builds a display label from the name, type
' and id.
Imports System.ComponentModel

''' <summary>
''' Implements station as used by Myriad.
''' </summary>
Public Class StationInfo
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Only SplitPlayer carries a Description attribute; ToString below uses the member name and
    ''' does not use this description.
    ''' </summary>
    Public Enum StationTypeEnum
        Playout = 0
        MyriadNetworkSE = 401
        <Description("Split Player")> SplitPlayer = 501
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Protected Friend lets derived classes and code in the same assembly raise notifications,
    ''' including for the computed properties.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _StationId As Integer = 0
    ''' <summary>
    ''' Requires implementation of INotifyPropertyChanged
    ''' </summary>
    Public Property StationId As Integer
        Set(value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
                ' FamilyStationId falls back to StationId when no parent is set, so its bound
                ' value may change as well.
                NotifyPropertyChanged("FamilyStationId")
            End If
        End Set
        Get
            Return _StationId
        End Get
    End Property
    Private _ParentStationId As Integer?

    Public Property ParentStationId As Integer?
        Set(value As Integer?)
            ' When the current value is Nothing, the change test is skipped, so setting Nothing on
            ' a station without a parent still raises all three notifications. Otherwise, Nullable
            ' Equals compares both presence and value.
            If Not _ParentStationId.HasValue OrElse Not _ParentStationId.Equals(value) Then
                _ParentStationId = value
                NotifyPropertyChanged("ParentStationId")
                NotifyPropertyChanged("HasParentStation")
                NotifyPropertyChanged("FamilyStationId")
            End If
        End Set
        Get
            Return _ParentStationId
        End Get
    End Property

    ''' <summary>
    ''' Read-only property returning the StationId of this station or if this is a "child" station, the StationId of the parent station.
    ''' </summary>
    Public ReadOnly Property FamilyStationId As Integer
        Get
            ' If with a nullable first operand returns the parent id when present and otherwise
            ' the station's own id: parent 3 and station 10 give 3, while no parent and station 10
            ' give 10.
            Return If(_ParentStationId, _StationId)
        End Get
    End Property

    Public ReadOnly Property HasParentStation As Boolean
        Get
            Return _ParentStationId.HasValue
        End Get
    End Property

    ''' <summary>
    ''' Read-only property returning the StationId of this station or if this is a "child" station which is configured to use the settings of the parent, the StationId of the parent station.
    ''' </summary>
    Public ReadOnly Property FamilySettingsStationId As Integer
        Get
            ' Both conditions must hold. With parent 3, station 10 and UseParentStationSettings
            ' False, the result is 10; with the flag True, it is 3. The flag defaults to True, so
            ' an assigned parent supplies the settings unless the flag is turned off.
            Return If(_ParentStationId.HasValue AndAlso UseParentStationSettings, _ParentStationId.Value, _StationId)
        End Get
    End Property

    Private _StationName As String = ""
    ''' <summary>
    ''' Requires implementation of INotifyPropertyChanged
    ''' </summary>
    Public Property StationName As String
        Set(value As String)
            ' IsNothing guards the Equals call, which would fail on a Nothing field; while the
            ' field is Nothing, any assignment notifies. String.Equals here is ordinal and
            ' case-sensitive, so a change of case alone counts as a change.
            If IsNothing(_StationName) OrElse Not _StationName.Equals(value) Then
                _StationName = value
                NotifyPropertyChanged("StationName")
            End If
        End Set
        Get
            Return _StationName
        End Get
    End Property

    Private _StationType As StationTypeEnum = StationTypeEnum.Playout
    ''' <summary>
    ''' Requires implementation of INotifyPropertyChanged
    ''' </summary>
    Public Property StationType As StationTypeEnum
        Set(value As StationTypeEnum)
            If Not _StationType.Equals(value) Then
                _StationType = value
                NotifyPropertyChanged("StationType")
            End If
        End Set
        Get
            Return _StationType
        End Get
    End Property

    Private _IsEnabled As Boolean = True
    ''' <summary>
    ''' Requires implementation of INotifyPropertyChanged
    ''' </summary>
    Public Property IsEnabled As Boolean
        Set(value As Boolean)
            If Not _IsEnabled.Equals(value) Then
                _IsEnabled = value
                NotifyPropertyChanged("IsEnabled")
            End If
        End Set
        Get
            Return _IsEnabled
        End Get
    End Property

    Private _IsTrainingStation As Boolean = False
    ''' <summary>
    ''' Requires implementation of INotifyPropertyChanged
    ''' </summary>
    Public Property IsTrainingStation As Boolean
        Set(value As Boolean)
            If Not _IsTrainingStation.Equals(value) Then
                _IsTrainingStation = value
                NotifyPropertyChanged("IsTrainingStation")
            End If
        End Set
        Get
            Return _IsTrainingStation
        End Get
    End Property

    Private _UseParentStationSettings As Boolean = True
    ''' <summary>
    ''' Requires implementation of INotifyPropertyChanged
    ''' </summary>
    Public Property UseParentStationSettings As Boolean
        Set(value As Boolean)
            If Not _UseParentStationSettings.Equals(value) Then
                _UseParentStationSettings = value
                NotifyPropertyChanged("UseParentStationSettings")
                ' FamilySettingsStationId depends on this flag, so bound views are told to refresh
                ' it too.
                NotifyPropertyChanged("FamilySettingsStationId")
            End If
        End Set
        Get
            Return _UseParentStationSettings
        End Get
    End Property

    Private _StationReference As String = ""
    ''' <summary>
    ''' Requires implementation of INotifyPropertyChanged
    ''' </summary>
    Public Property StationReference As String
        Set(value As String)
            ' Uses the same Nothing guard and ordinal, case-sensitive comparison as StationName.
            If IsNothing(_StationReference) OrElse Not _StationReference.Equals(value) Then
                _StationReference = value
                NotifyPropertyChanged("StationReference")
            End If
        End Set
        Get
            Return _StationReference
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Playout stations omit the type: name "Main" and id 7 give "Main (ID: 7)". A SplitPlayer
        ' gives "Main (SplitPlayer) (ID: 7)", using the enum member name.
        Select Case StationType
            Case StationTypeEnum.Playout
                Return String.Format("{0} (ID: {1})", StationName, StationId.ToString)
            Case Else
                Return String.Format("{0} ({1}) (ID: {2})", StationName, StationType.ToString, StationId.ToString)
        End Select
    End Function
End Class
