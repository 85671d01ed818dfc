Imports System.ComponentModel
Imports System.Windows

Namespace Schedule

    ''' <summary>
    ''' Shows a clock's settings for an hour about to be scheduled and lets the user change the
    ''' parts the flags enable; the edited clock is the one the scheduler then uses.
    ''' </summary>
    Public Class EditClockWindow
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Each member is a single bit, so callers can combine them. VisibleWhen tests one bit to
        ''' show or collapse one group of controls, and All is every group.
        ''' </summary>
        <Flags>
        Public Enum EnableClockSettingsFlags
            ''' <summary>Hour mode and the length to fill.</summary>
            Main = 1
            ''' <summary>The weighting of each song and link category.</summary>
            Songtypes_Artists = 2
            ''' <summary>Whether the clock's weightings and rules replace the station rules.</summary>
            Hour_Rotations = 4
            ''' <summary>Start and finish items, links added between songs, the starting auto hook.</summary>
            Passive_Options_Bits = 8
            All = Main Or Songtypes_Artists Or Hour_Rotations Or Passive_Options_Bits
        End Enum

        ''' <summary>
        ''' Told whether the window closed by OK or by Cancel.
        ''' </summary>
        Private ReadOnly _WindowWatcher As New Common5.Metrics.WindowWatcher(Me)
        Private ReadOnly _MyriadDatabase As MyriadDatabaseBase

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' A flags value of 0 is taken as All, so a caller passing no flags sees every section. The
        ''' properties below also handle a Nothing clock.
        ''' </summary>
        Public Sub New(database As MyriadDatabaseBase, clock As Clock, flags As EnableClockSettingsFlags)
            InitializeComponent()
            _MyriadDatabase = database
            Me.Clock = clock
            Me.Flags = If(flags = 0, EnableClockSettingsFlags.All, flags)
        End Sub

        Public ReadOnly Property Clock As Clock
        Public ReadOnly Property Flags As EnableClockSettingsFlags

        ''' <summary>
        ''' Bitwise test of one flag. With Flags = Main Or Hour_Rotations (5), testing
        ''' Songtypes_Artists (2) gives 0, so that group is Collapsed and takes no layout space.
        ''' Testing Hour_Rotations (4) gives 4, so that group is Visible.
        ''' </summary>
        Private Function VisibleWhen(flag As EnableClockSettingsFlags) As Visibility
            Return If((Flags And flag) <> 0, Visibility.Visible, Visibility.Collapsed)
        End Function

        Public ReadOnly Property MainVisibility As Visibility
            Get
                Return VisibleWhen(EnableClockSettingsFlags.Main)
            End Get
        End Property

        Public ReadOnly Property SongTypesVisibility As Visibility
            Get
                Return VisibleWhen(EnableClockSettingsFlags.Songtypes_Artists)
            End Get
        End Property

        Public ReadOnly Property HourRotationsVisibility As Visibility
            Get
                Return VisibleWhen(EnableClockSettingsFlags.Hour_Rotations)
            End Get
        End Property

        Public ReadOnly Property PassiveOptionsVisibility As Visibility
            Get
                Return VisibleWhen(EnableClockSettingsFlags.Passive_Options_Bits)
            End Get
        End Property

        ''' <summary>
        ''' Reads False when there is no clock. Unchecking sets AutoFade, so any other hour mode the
        ''' clock had is replaced by AutoFade. Setting it without a clock is ignored and raises no
        ''' change.
        ''' </summary>
        Public Property IsLiveAssist As Boolean
            Get
                Return Clock?.HourMode = Clock.AvailableHourModes.LiveAssist
            End Get
            Set(value As Boolean)
                If Clock Is Nothing Then Return
                Clock.HourMode = If(value, Clock.AvailableHourModes.LiveAssist, Clock.AvailableHourModes.AutoFade)
                NotifyPropertyChanged("IsLiveAssist")
            End Set
        End Property

        ''' <summary>The clock's minimum duration in whole minutes; text that is not a number leaves it.</summary>
        Public Property MinimumDurationMinutes As String
            Get
                ' Rounds TotalMinutes to whole minutes for display, so one hour and twenty seconds
                ' shows as 60.
                Return If(Clock Is Nothing, "", CInt(Clock.Settings.MinimumDuration.TotalMinutes).ToString())
            End Get
            Set(value As String)
                ' Text such as "30" sets 30 minutes. Text that is negative or not a whole number
                ' leaves the duration unchanged and raises no change notification.
                Dim minutes As Integer
                If Clock IsNot Nothing AndAlso Integer.TryParse(value, minutes) AndAlso minutes >= 0 Then
                    Clock.Settings.MinimumDuration = TimeSpan.FromMinutes(minutes)
                    NotifyPropertyChanged("MinimumDurationMinutes")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Creates the auto hook when missing, so the editor always receives the object held by the
        ''' clock's settings.
        ''' </summary>
        Private Sub EditAutoHookButton_Click(sender As Object, e As RoutedEventArgs) Handles EditAutoHookButton.Click
            If Clock Is Nothing Then Return
            If Clock.Settings.StartAutoHook Is Nothing Then Clock.Settings.StartAutoHook = New AutoHookParams
            DbCoreShared.EditAutoHook(Me, _MyriadDatabase, Clock.Settings.StartAutoHook)
        End Sub

        ''' <summary>
        ''' Setting DialogResult to True closes a window shown with ShowDialog and makes that call
        ''' return True.
        ''' </summary>
        Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
            _WindowWatcher.UserClickedOk()
            DialogResult = True
        End Sub

        ''' <summary>
        ''' Only reports the cancel. Edits already bound into Clock are not reverted here.
        ''' </summary>
        Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
            _WindowWatcher.UserClickedCancel()
        End Sub

    End Class

End Namespace
