' Holds the shared enums used across the database and playout code, a helper that opens the
' station-settings dialog, two WPF converters that colour a mode, and a bindable parameter set
' saved as JSON. DisplayStationSettingsAsync reads the station record first. It then either shows
' StationSettingsWindow and reloads settings, or explains that a child station must be edited
' through its parent. Both converters resolve an incoming enum value to a QaeModeEnum member by
' name, then pick a colour or brush. AutoHookParams keeps its state in backing fields and maps
' them to short JSON keys through Json.NET attributes.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.Serialization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadCore5.Media
Imports GaldeLio.MyriadCore5.Schedule
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class DbCoreShared

    ''' <summary>
    ''' Each named value is zero or a distinct power of two, and the aliases reuse the numbers of
    ''' Unknown, Personal and Shared; so UserFavourites equals Personal, and ToString on such a
    ''' shared value may return either name.
    ''' </summary>
    Public Enum FavouritesTypeEnum
        Unknown = 0
        Personal = 1
        [Shared] = 2
        Network = 4
        ' The names the playout's favourites code also uses: an unset type, the user's own and
        ' the shared sets, and the sets it builds itself (a system category, news, or a set that
        ' plays straight from a button index).
        Undefined = Unknown
        UserFavourites = Personal
        SharedFavourites = [Shared]
        SystemCategorySet = 8
        News = 16
        DirectToIndex = 32
    End Enum

    ''' <summary>
    ''' Local is 8, leaving 4 unused, so these numbers line up with the Personal and Shared numbers
    ''' of FavouritesTypeEnum.
    ''' </summary>
    Public Enum MediaItemJumpSetTypeEnum
        Unknown = 0
        Personal = 1
        [Shared] = 2
        Local = 8
    End Enum

    ''' <summary>
    ''' Circular and Linear take the implicit values 0 and 1, so None at 2 follows them directly.
    ''' </summary>
    Public Enum ProgressBarTypeEnum
        Circular
        Linear
        ' The names the playout's code (007) gives these values, and the values only it uses.
        None = 2
    End Enum

    ''' <summary>
    ''' Only members marked EnumMember take part in data-contract serialisation, so the playout-only
    ''' values 11 to 17 and 254 are not among the serialisable names.
    ''' </summary>
    <DataContract>
    Public Enum QaeModeEnum
        <EnumMember>
        Standby = 0
        <EnumMember>
        LiveAssist = 1
        <EnumMember>
        Automation = 2
        <EnumMember>
        AutoFade = 3
        <EnumMember>
        Normal = 4
        <EnumMember>
        Hour = 5
        <EnumMember>
        OpenSegment = 6
        <EnumMember>
        VariableLogTimes = 7
        ' From LivePick up, an hour's items may not be changed to Stop (MyriadLog).
        <EnumMember>
        LivePick = 8
        <EnumMember>
        Emergency = 9
        <EnumMember>
        LifeSafety = 10
        <EnumMember>
        QueryLog = 255
        ' The names the playout's code (007) gives these values, and the values only it uses.
        [Off] = Standby
        Stopped = Standby
        Live = LiveAssist
        Manual = LiveAssist
        Automatic = Automation
        Fades = AutoFade
        AAuto = 11
        Preview = 12
        WithTrace = 13
        TodAuto = 14
        Neutral = 15
        Disabled = 16
        programming = 17
        Unknown = 254
    End Enum

    ''' <summary>
    ''' The Description text is the display label for each style.
    ''' </summary>
    Public Enum ViewStyle
        <Description("Standard")>
        Standard = 0
        ' The pad's tiles (the playout, 007).
        <Description("Tile")>
        Tile = 1
        <Description("Simple (Single Row)")>
        SimpleSingleRow = 2
        <Description("Enhanced (Single Row)")>
        EnhancedSingleRow = 3
    End Enum

    ''' <summary>
    ''' Returns False when the station is missing or inherits its parent's settings, and True once
    ''' the dialog has been shown, whether the user saved or cancelled.
    ''' </summary>
    Public Shared Async Function DisplayStationSettingsAsync(parentElement As FrameworkElement, database As MyriadDatabase, stationId As Integer) As Task(Of Boolean)

        Dim si = Await database.ReadStationInfoAsync(stationId, False)
        If si Is Nothing Then
            Return False
        End If
        ' A station that has a parent but sets UseParentStationSettings to False still counts as
        ' editable and gets its own dialog.
        Dim isChild = (si.ParentStationId.HasValue AndAlso si.UseParentStationSettings)
        If Not isChild Then
            Dim ssdw As New StationSettingsWindow(database, si.StationId)
            ssdw.Title = $"Edit Station Settings '{si.ToString()}'"
            ' The owner is the element itself when it is a Window; otherwise it is the window
            ' found by HelperWpf.FindParent. With no element the dialog opens without an owner.
            If TypeOf parentElement Is Window Then
                ssdw.Owner = CType(parentElement, Window)
            ElseIf parentElement IsNot Nothing Then
                ssdw.Owner = HelperWpf.FindParent(Of Window)(parentElement)
            End If
            ' ShowDialog returns a nullable Boolean, and If treats Nothing like False, so only an
            ' explicit True triggers the settings reload.
            Dim result = ssdw.ShowDialog()
            If result Then
                Await database.ReloadSettingsAsync(False)
            End If
            ssdw.Close()
            Return True
        Else
            ' The parent is read only to name it in the message; if it cannot be read, an empty
            ' name is shown.
            Dim parent = Await database.ReadStationInfoAsync(si.ParentStationId.Value, False)
            MessageBox.Show($"You cannot edit the Settings for this Station because it is a child of station '{If(parent?.ToString(), "")}', so shares all of its settings." & vbLf & vbLf & "You will need to edit the settings for that Station instead.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If

    End Function

End Class


''' <summary>
''' Maps a mode to a Color: AutoFade light green, Automation green, LiveAssist orange, and every
''' other mode or unmatched name gray.
''' </summary>
Public Class QaeModeToColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Any enum type is accepted, but the value must be a defined member of its own type; an
        ' undefined value yields UnsetValue, so the binding falls back.
        If Not [Enum].IsDefined(value.GetType(), value) Then
            Return DependencyProperty.UnsetValue
        End If
        Dim mode As DbCoreShared.QaeModeEnum
        ' The value is matched by member name, not by number: a QaeModeEnum value of 1 may print
        ' as Live or Manual, and both names parse back to 1, giving orange.
        If [Enum].TryParse(Of DbCoreShared.QaeModeEnum)([Enum].Parse(value.GetType(), value.ToString()).ToString(), mode) Then
            Select Case mode
                Case DbCoreShared.QaeModeEnum.AutoFade
                    Return Colors.LightGreen
                Case DbCoreShared.QaeModeEnum.Automation
                    Return Colors.Green
                Case DbCoreShared.QaeModeEnum.LiveAssist
                    Return Colors.Orange
                Case DbCoreShared.QaeModeEnum.QueryLog
                    Return Colors.Gray
                Case Else
                    Return Colors.Gray
            End Select
        End If
        Return Colors.Gray
    End Function

    ''' <summary>
    ''' Whatever colour comes in, QueryLog is returned.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return DbCoreShared.QaeModeEnum.QueryLog
    End Function

End Class


''' <summary>
''' Same name-based mapping as QaeModeToColorConverter, but it returns the shared Brushes instances,
''' which are frozen and cannot be modified.
''' </summary>
Public Class QaeModeToBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not [Enum].IsDefined(value.GetType(), value) Then
            Return DependencyProperty.UnsetValue
        End If
        Dim mode As DbCoreShared.QaeModeEnum
        If [Enum].TryParse(Of DbCoreShared.QaeModeEnum)([Enum].Parse(value.GetType(), value.ToString()).ToString(), mode) Then
            Select Case mode
                Case DbCoreShared.QaeModeEnum.AutoFade
                    Return Brushes.LightGreen
                Case DbCoreShared.QaeModeEnum.Automation
                    Return Brushes.Green
                Case DbCoreShared.QaeModeEnum.LiveAssist
                    Return Brushes.Orange
                Case DbCoreShared.QaeModeEnum.QueryLog
                    Return Brushes.Gray
                Case Else
                    Return Brushes.Gray
            End Select
        End If
        Return Brushes.Gray
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return DbCoreShared.QaeModeEnum.QueryLog
    End Function

End Class


''' <summary>
''' The four media-ID setters and the SelectionMode setter raise PropertyChanged only when the value
''' really changes.
''' </summary>
Public Class AutoHookParams
    Implements INotifyPropertyChanged

#Disable Warning CA1003 ' Use generic event handler instances
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#Enable Warning CA1003 ' Use generic event handler instances

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so this can be called before any
    ''' binding exists.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _StartMediaId As Integer = 0
    <Newtonsoft.Json.JsonProperty("start")>
    Public Property StartMediaId As Integer
        Get
            Return _StartMediaId
        End Get
        Set
            If Not _StartMediaId.Equals(Value) Then
                _StartMediaId = Value
                NotifyPropertyChanged(NameOf(StartMediaId))
            End If
        End Set
    End Property

    Private _SeparatorMediaId As Integer = 0
    <Newtonsoft.Json.JsonProperty("sep")>
    Public Property SeparatorMediaId As Integer
        Get
            Return _SeparatorMediaId
        End Get
        Set
            If Not _SeparatorMediaId.Equals(Value) Then
                _SeparatorMediaId = Value
                NotifyPropertyChanged(NameOf(SeparatorMediaId))
            End If
        End Set
    End Property

    Private _EndMediaId As Integer = 0
    <Newtonsoft.Json.JsonProperty("end")>
    Public Property EndMediaId As Integer
        Get
            Return _EndMediaId
        End Get
        Set
            If Not _EndMediaId.Equals(Value) Then
                _EndMediaId = Value
                NotifyPropertyChanged(NameOf(EndMediaId))
            End If
        End Set
    End Property

    Private _AlternateMediaId As Integer = 0
    <Newtonsoft.Json.JsonProperty("alt")>
    Public Property AlternateMediaId As Integer
        Get
            Return _AlternateMediaId
        End Get
        Set
            If Not _AlternateMediaId.Equals(Value) Then
                _AlternateMediaId = Value
                NotifyPropertyChanged(NameOf(AlternateMediaId))
            End If
        End Set
    End Property

    ''' <summary>
    ''' NextReverse is 4096 Or 1 = 4097, so it carries the same low bit as Next plus the 4096 bit;
    ''' masking with 4095 reduces it to Next.
    ''' </summary>
    Public Enum SelectionModeEnum
        <Description("Next X items")>
        [Next] = 1
        <Description("Random X items")>
        Random = 2
        <Description("Next X items (Reversed)")>
        NextReverse = 4096 Or 1
    End Enum
    ''' <summary>
    ''' The JSON attribute sits on the backing field, so Json.NET reads and writes "mode" straight
    ''' into the field, bypassing the setter and its change notification; the default is
    ''' NextReverse.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("mode")>
    Private _SelectionMode As SelectionModeEnum = SelectionModeEnum.NextReverse
    Public Property SelectionMode As SelectionModeEnum
        Get
            Return _SelectionMode
        End Get
        Set
            If Not _SelectionMode.Equals(Value) Then
                _SelectionMode = Value
                NotifyPropertyChanged(NameOf(SelectionMode))
            End If
        End Set
    End Property

    ''' <summary>
    ''' NumberItems, NumberHours and StopAtNextHook store the value directly and raise no
    ''' PropertyChanged; their defaults are 3 items, 1 hour and stopping at the next hook.
    ''' </summary>
    Private _NumberItems As Long = 3
    <Newtonsoft.Json.JsonProperty("items")>
    Public Property NumberItems As Long
        Get
            Return _NumberItems
        End Get
        Set
            _NumberItems = Value
        End Set
    End Property

    Private _NumberHours As Long = 1
    <Newtonsoft.Json.JsonProperty("hours")>
    Public Property NumberHours As Long
        Get
            Return _NumberHours
        End Get
        Set
            _NumberHours = Value
        End Set
    End Property

    Private _StopAtNextHook As Boolean = True
    <Newtonsoft.Json.JsonProperty("stopAtHook")>
    Public Property StopAtNextHook As Boolean
        Get
            Return _StopAtNextHook
        End Get
        Set
            _StopAtNextHook = Value
        End Set
    End Property

End Class
