' Adapts a ClockInfo to the IScheduleElement contract so a clock can take part in a schedule. Its
' reference and name come from the wrapped clock, and the station rules name is exposed as
' secondary information. Station id and the default flag are plain settable state.
Imports GaldeLio.MyriadDatabaseCore5.Schedule

Namespace Schedule
    Public Class ClockInfoScheduleElement
        Implements IScheduleElement

#Region " Public Properties "
        ''' <summary>
        ''' May be Nothing; the interface getters below check for that and fall back to neutral
        ''' values.
        ''' </summary>
        Public Property ClockInfo As ClockInfo
        Public Property StationRulesName As String
#End Region


#Region " Constructors "
        ''' <summary>
        ''' Neither argument is checked, so a Nothing clock still gives a usable element with
        ''' reference 0 and an empty name.
        ''' </summary>
        Public Sub New(clockInfo As ClockInfo, stationRulesName As String)
            Me.ClockInfo = clockInfo
            Me.StationRulesName = stationRulesName
        End Sub
#End Region

#Region " Private Variables "
        Private _StationId As Integer
        ''' <summary>
        ''' Starts False, and nothing in this class assigns it or _HasIsDefault, so HasDateRange and
        ''' HasIsDefault report False.
        ''' </summary>
        Dim _HasDateRange As Boolean = False
        Dim _HasIsDefault As Boolean = False
        Dim _IsDefault As Boolean
#End Region

#Region " IScheduleElement Implementation"
        Public ReadOnly Property ElementReference As Integer Implements IScheduleElement.ElementReference
            Get
                ' _ClockInfo is where VB stores the value of the auto-implemented ClockInfo
                ' property, so this reads that property's value directly.
                If _ClockInfo IsNot Nothing Then
                    Return _ClockInfo.ClockReference
                Else
                    ' 0 stands for no clock reference when no clock is attached.
                    Return 0
                End If
            End Get
        End Property


        Public Property StationId As Integer Implements IScheduleElement.StationId
            Get
                Return _StationId
            End Get
            Set(value As Integer)
                _StationId = value
            End Set
        End Property

        Public ReadOnly Property ElementName As String Implements IScheduleElement.ElementName
            Get
                If _ClockInfo IsNot Nothing Then
                    Return _ClockInfo.ClockName
                Else
                    Return ""
                End If
            End Get
        End Property

        Public ReadOnly Property HasDateRange As Boolean Implements IScheduleElement.HasDateRange
            Get
                Return _HasDateRange
            End Get
        End Property

        Public ReadOnly Property HasIsDefault As Boolean Implements IScheduleElement.HasIsDefault
            Get
                Return _HasIsDefault
            End Get
        End Property

        Public Property IsDefault As Boolean Implements IScheduleElement.IsDefault
            Get
                Return _IsDefault
            End Get
            Set(value As Boolean)
                _IsDefault = value
            End Set
        End Property

        Public ReadOnly Property SecondaryInformation As String Implements IScheduleElement.SecondaryInformation
            Get
                ' Returns the name given to the constructor unchanged, which may be Nothing.
                Return StationRulesName
            End Get
        End Property


#End Region

    End Class
End Namespace
