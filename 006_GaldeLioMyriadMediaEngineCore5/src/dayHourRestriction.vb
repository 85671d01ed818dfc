Imports System.Runtime.Serialization
Imports System.ComponentModel

''' <summary>
''' No longer used, but needed here until after transitional upgrades.
''' </summary>
<DataContract()>
Public Class DayHourRestriction
    Implements IDisposable
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    <DataMember(EmitDefaultValue:=False)>
    Public Property DayOfWeek As Integer

    Public ReadOnly Property DayOfWeekCaption As String
        Get
            ' With Monday first, DayOfWeek 1 is Monday and 7 is Sunday; WeekdayName throws
            ' outside 1 to 7, including the unset 0.
            Return WeekdayName(DayOfWeek, True, FirstDayOfWeek.Monday)
        End Get
    End Property

    ''' <summary>
    ''' Data contract reading runs neither this initializer nor New, so the collection is
    ''' filled before reading starts and replaced when the HourRestrictions value is read.
    ''' </summary>
    Private _HourRestrictions As ObjectModel.ObservableCollection(Of Integer) = New ObjectModel.ObservableCollection(Of Integer)

    ''' <summary>
    ''' The hours in which the audio can be played.
    ''' representated by a collection of 24 values,
    ''' 1 meaning the hour is allowed.
    ''' </summary>
    Public Property HourRestrictions As ObjectModel.ObservableCollection(Of Integer)
        Get
            Return _HourRestrictions
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of Integer))
            ' Equals compares references, so a new collection with identical contents still
            ' raises PropertyChanged.
            If _HourRestrictions Is Nothing OrElse Not _HourRestrictions.Equals(value) Then
                _HourRestrictions = value
                NotifyPropertyChanged("HourRestrictions")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Saves the 24 hours as one bitmask; with no hour allowed the value is 0 and is left out.
    ''' </summary>
    <DataMember(Name:="HourRestrictions", EmitDefaultValue:=False)>
    Private Property HourRestrictionsSerializer As Integer
        Get
            Return GetDayHourRestrictionValue()
        End Get
        Set(ByVal value As Integer)
            SetDayHourRestrictionValue(value)
        End Set
    End Property

    <OnDeserializing()>
    Private Sub OnDeserializingHourRestrictions(ByVal context As StreamingContext)
        SetDayHourRestrictionValue(0)
    End Sub

    ''' <summary>
    ''' Bit i is set when hour i is non-zero, e.g. hours 0 and 3 give 1 + 8 = 9. More than 31
    ''' entries overflow CInt.
    ''' </summary>
    Public Function GetDayHourRestrictionValue() As Integer
        Dim value As Integer = 0

        For i As Integer = 0 To HourRestrictions.Count - 1
            If Not HourRestrictions(i) = 0 Then
                value = CInt(value Or CLng(2 ^ i))
            End If
        Next
        Return value
    End Function

    Public Sub SetDayHourRestrictionValue(ByVal value As Integer)
        Dim collection As New ObjectModel.ObservableCollection(Of Integer)
        ' Only bits 0 to 23 are read, always giving 24 entries of 0 or 1.
        For i As Integer = 0 To 23
            collection.Add(If((value And CLng(2 ^ i)) = 0, 0, 1))
        Next
        HourRestrictions = collection
    End Sub

    Sub New()
        ' build empty rules list for user interface.
        Dim hourRestrictionsX As New List(Of Integer)
        For i As Integer = 0 To 23
            hourRestrictionsX.Add(0)
        Next
        HourRestrictions = New ObjectModel.ObservableCollection(Of Integer)(hourRestrictionsX)
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Clear raises a reset for bound views before the reference is dropped;
                ' afterwards GetDayHourRestrictionValue fails, while CheckIsSetToDefaults
                ' treats Nothing as default.
                Me.HourRestrictions?.Clear()
                Me.HourRestrictions = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

    Public Function CheckIsSetToDefaults() As Boolean
        If HourRestrictions Is Nothing Then
            Return True
        Else
            Return Not HourRestrictions.Any(Function(v) v <> 0)
        End If
    End Function
End Class
