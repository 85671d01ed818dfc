' Defines the nested settings groups of StationSettings: auto-trim and time-stretch options, log
' display and log editing options, now-playing options and log-import options, plus two connection
' settings classes derived from SettingsBase. Each INotifyPropertyChanged group has its own
' PropertyChanged event and NotifyPropertyChanged helper, but only the hand-written properties
' call that helper, so assigning an auto-implemented property raises no event. Every hand-written
' setter compares the new value with its backing field through Equals and returns early when they
' match, so re-assigning the current value never notifies. In SplitSettingsClass, changing
' SplitType also sets the inherited IsEnabled flag.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class StationSettings
	Implements INotifyPropertyChanged
#Region "Local Variables"

#End Region
#Region "Constructors"


#End Region

#Region "Public variables and properties"
       Partial Public Class AutoTrimSettings
           Implements INotifyPropertyChanged
           Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
           ''' <summary>
           ''' Protected Friend, so derived classes and other code in the assembly can raise the
           ''' event for a named property; the name is passed through as given, so it has to match a
           ''' real property for bound listeners to react.
           ''' </summary>
           Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
               ' RaiseEvent does nothing when no handler is attached, so setters can call this
               ' before anyone subscribes.
               RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
           End Sub

           ''' <summary>
           ''' From here to AutoTrimAllowFadeMode the members are auto-implemented, so assigning
           ''' them stores the value but raises no PropertyChanged event.
           ''' </summary>
           <DataMember()>
           Public Property MaxTrimLastItemIsEnabled As Boolean = False ' Last Track is normally exempt from being trimmed to enforce the position.
           ''' <summary>
           ''' The defaults are 90 seconds for the last item and 10 seconds for each other item; a
           ''' new instance gets these without any setter running.
           ''' </summary>
           <DataMember()>
           Public Property MaxTrimLastItemDuration As TimeSpan = TimeSpan.FromSeconds(90)
           <DataMember()>
           Public Property MaxTrimEachItemDuration As TimeSpan = TimeSpan.FromSeconds(10)

           <DataMember()>
           Public Property AudioNormalFadeDuration As TimeSpan = TimeSpan.FromSeconds(4)

           <DataMember()>
           Public Property ForceFadeLastItemBeforeAbTime As Boolean = True

           <DataMember()>
           Public Property ForceFadeLastItemBeforeHourEnd As Boolean = True

           ''' <summary>
           ''' The initializer sets the field directly, so a new instance starts in FadeAndSoftFade
           ''' without raising a notification.
           ''' </summary>
           Private _AutoTrimAllowFadeMode As AutoTrimAllowFadeModeEnum = AutoTrimAllowFadeModeEnum.FadeAndSoftFade
           <DataMember()>
           Public Property AutoTrimAllowFadeMode As AutoTrimAllowFadeModeEnum
               Get
                   Return _AutoTrimAllowFadeMode
               End Get
               Set
                   ' Equals on an enum compares the underlying values, so assigning the mode
                   ' already held returns here and listeners see nothing.
                   If _AutoTrimAllowFadeMode.Equals(Value) Then
                       Return
                   End If
                   _AutoTrimAllowFadeMode = Value
                   ' NameOf keeps the event's property name in step with the property if it is
                   ' renamed.
                   NotifyPropertyChanged(NameOf(AutoTrimAllowFadeMode))
               End Set
           End Property


           ''' <summary>
           ''' Auto-implemented like the Boolean flags below it, so changing the rules raises no
           ''' event.
           ''' </summary>
           <DataMember()>
           Public Property AutoTrimRules As AutoTrimRulesEnum = AutoTrimRulesEnum.AutoAndForceFade

           ''' <summary>
           ''' Only allows AutoTrim to apply this fade if the following item is a VoiceLink and the previous item isn't a VoiceLink,
           ''' thus allowing for extra time to be voiced.
           ''' </summary>
           ''' <returns></returns>
           <DataMember()>
           Public Property AllowFadeItemsPreVoiceLinks As Boolean = True

           ''' <summary>
           ''' Only allows AutoTrim to apply this fade if the following item is a VoiceLink and the previous item isn't a VoiceLink,
           ''' thus allowing for extra time to be voiced.
           ''' </summary>
           ''' <returns></returns>
           <DataMember()>
           Public Property AllowFadeNonSongItemsPreVoiceLinks As Boolean = True

           ''' <summary>
           ''' Picks one of the two pre-VoiceLink flags by item type: MusicTrack returns
           ''' AllowFadeItemsPreVoiceLinks, and every other MyriadItemTypes value falls to Case Else
           ''' and returns AllowFadeNonSongItemsPreVoiceLinks. With both flags at their default True
           ''' the result is True for any type.
           ''' </summary>
           Public Function GetFadePreVoiceLinksByItemType(itemType As MyriadItemTypes) As Boolean
               Select Case itemType
                   Case MyriadItemTypes.MusicTrack
                       Return AllowFadeItemsPreVoiceLinks
                   Case Else
                       Return AllowFadeNonSongItemsPreVoiceLinks
               End Select
           End Function

           ''' <summary>
           ''' Starts at Standard; like the other hand-written properties, only a change to a
           ''' different value notifies.
           ''' </summary>
           Private _DropMode As AutoTrimDropModeEnum = AutoTrimDropModeEnum.Standard
           <DataMember> Public Property DropMode As AutoTrimDropModeEnum
               Get
                   Return _DropMode
               End Get
               Set
                   If _DropMode.Equals(Value) Then
                       Return
                   End If
                   _DropMode = Value
                   NotifyPropertyChanged(NameOf(DropMode))
               End Set
           End Property


           ''' <summary>
           ''' Follows the same compare, store and notify pattern, so toggling from False to True
           ''' raises one event and a second True assignment raises none.
           ''' </summary>
           <DataMember>
           Public Property EnableTimeStretch As Boolean
               Get
                   Return _EnableTimeStretch
               End Get
               Set
                   If _EnableTimeStretch.Equals(Value) Then
                       Return
                   End If

                   _EnableTimeStretch = Value
                   NotifyPropertyChanged(NameOf(EnableTimeStretch))
               End Set
           End Property

           ''' <summary>
           ''' Defaults are 2.0 for stretching and 3.0 for shrinking. No range is enforced, so
           ''' negative or very large values are stored and announced as given.
           ''' </summary>
           Private _MaxTimeStretchPercentage As Double = 2.0
           <DataMember>
           Public Property MaxTimeStretchPercentage As Double
               Get
                   Return _MaxTimeStretchPercentage
               End Get
               Set
                   ' Double.Equals treats NaN as equal to NaN, so assigning NaN a second time
                   ' returns here, whereas the = operator would report them unequal.
                   If _MaxTimeStretchPercentage.Equals(Value) Then
                       Return
                   End If
                   _MaxTimeStretchPercentage = Value
                   NotifyPropertyChanged(NameOf(MaxTimeStretchPercentage))
               End Set
           End Property

           Private _MaxTimeShrinkPercentage As Double = 3.0
           <DataMember> Public Property MaxTimeShrinkPercentage As Double
               Get
                   Return _MaxTimeShrinkPercentage
               End Get
               Set
                   If _MaxTimeShrinkPercentage.Equals(Value) Then
                       Return
                   End If
                   _MaxTimeShrinkPercentage = Value
                   NotifyPropertyChanged(NameOf(MaxTimeShrinkPercentage))
               End Set
           End Property

           ''' <summary>
           ''' Defaults to True, so pitch preservation is on until explicitly cleared.
           ''' </summary>
           Private _TimeStretchPreservePitch As Boolean = True
           <DataMember> Public Property TimeStretchPreservePitch As Boolean
               Get
                   Return _TimeStretchPreservePitch
               End Get
               Set
                   If _TimeStretchPreservePitch.Equals(Value) Then
                       Return
                   End If
                   _TimeStretchPreservePitch = Value
                   NotifyPropertyChanged(NameOf(TimeStretchPreservePitch))
               End Set
           End Property

           ''' <summary>
           ''' Uses the same early-return check, so only a real change of the Boolean notifies.
           ''' </summary>
           <DataMember>
           Public Property AllowLinksToBeDroppedWhenSongsAreDropped As Boolean
               Get
                   Return _AllowLinksToBeDroppedWhenSongsAreDropped
               End Get
               Set
                   If _AllowLinksToBeDroppedWhenSongsAreDropped.Equals(Value) Then
                       Return
                   End If
                   _AllowLinksToBeDroppedWhenSongsAreDropped = Value
                   NotifyPropertyChanged(NameOf(AllowLinksToBeDroppedWhenSongsAreDropped))
               End Set
           End Property

           ''' <summary>
           ''' Starts at DontAutoFill; the initializer does not raise an event.
           ''' </summary>
           Private _AutoFillMode As AutoFillModeEnum = AutoFillModeEnum.DontAutoFill
           <DataMember>
           Public Property AutoFillMode As AutoFillModeEnum
               Get
                   Return _AutoFillMode
               End Get
               Set
                   If _AutoFillMode.Equals(Value) Then
                       Return
                   End If
                   _AutoFillMode = Value
                   NotifyPropertyChanged(NameOf(AutoFillMode))
               End Set
           End Property
       End Class

	''' <summary>
	''' Various settings related to the Log's display.
	''' </summary>
	Public Class LogDisplaySettings
		Implements INotifyPropertyChanged
		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
		Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		''' <summary>
		''' The four Boolean display flags below are auto-implemented, all default to False and
		''' change without notification.
		''' </summary>
		<DataMember()>
		Public Property DisplayTimingFromLog As Boolean = False


		<DataMember()>
		Public Property PreferMediaItemTitles As Boolean = False

		<DataMember()>
		Public Property DisplayReferenceTimes As Boolean = False


		<DataMember()>
		Public Property UseColorsFromMediaItems As Boolean = False

		''' <summary>
		''' Starts at CurrencyEnum.None; it is the only property in this class that raises
		''' PropertyChanged.
		''' </summary>
		Private _AdvertsSymbol As CurrencyEnum = CurrencyEnum.None
		<DataMember()>
		Public Property AdvertsSymbol As CurrencyEnum
			Get
				Return _AdvertsSymbol
			End Get
			Set
				If _AdvertsSymbol.Equals(Value) Then
					Return
				End If
				_AdvertsSymbol = Value
				NotifyPropertyChanged(NameOf(AdvertsSymbol))
			End Set
		End Property
	End Class

	''' <summary>
	''' Holds one property, which notifies on change.
	''' </summary>
	Public Class LogEditingSettings
		Implements INotifyPropertyChanged
		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
		Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		''' <summary>
		''' Normally set to True, this means new items will never replace the log to set the stop time to now.
		''' </summary>
		''' <returns></returns>
		Private _NewItemsStopAtEnd As Boolean
		''' <summary>
		''' The backing field has no initializer, so a new instance starts at False until a
		''' different value is assigned.
		''' </summary>
		<DataMember>
		Public Property NewItemsStopAtEnd As Boolean
			Get
				Return _NewItemsStopAtEnd
			End Get
			Set
				If _NewItemsStopAtEnd.Equals(Value) Then
					Return
				End If
				_NewItemsStopAtEnd = Value
				NotifyPropertyChanged(NameOf(NewItemsStopAtEnd))
			End Set
		End Property
	End Class


       ''' <summary>
       ''' Connection settings whose connection type is fixed at LocalTextTransfer.
       ''' </summary>
       Public Class OcpSettingsClass
           Inherits Stations.Settings.Connections.SettingsBase
           ''' <summary>
           ''' ReadOnly auto-property with an initializer: the value is set at construction and only
           ''' a constructor of this class could change it.
           ''' </summary>
           Public Overrides ReadOnly Property ConnectionType As Connections.ConnectionTypeEnum = Global.GaldeLio.MyriadCore5.Connections.ConnectionTypeEnum.LocalTextTransfer

           ''' <summary>
           ''' Private and never assigned after its initializer, so Summary always returns an empty
           ''' string.
           ''' </summary>
           Private _Summary As String = ""

           Public Overrides ReadOnly Property Summary As String
               Get
                   Return _Summary
               End Get
           End Property

           ''' <summary>
           ''' Returns an empty string, and SetFromSettingsString below ignores its argument and
           ''' returns True, so any string is accepted and nothing is stored from it.
           ''' </summary>
           Public Overrides Function GetSettingsString() As String
               Return ""
           End Function

           Public Overrides Function SetFromSettingsString(settings As String) As Boolean
               Return True
           End Function

           ''' <summary>
           ''' Always returns an empty string.
           ''' </summary>
           Public Overrides Function GetSettingsErrors() As String
               Return ""
           End Function
       End Class

       Public Class SplitSettingsClass
           Inherits Stations.Settings.Connections.SettingsBase

           ''' <summary>
           ''' These auto-properties carry no DataMember attribute and raise no PropertyChanged
           ''' event when assigned.
           ''' </summary>
           Public Property SendDumpOnGo As Boolean = True 'Default True.
           Public Property WaitUntilComplete As Boolean = True 'Default True, so we wait for all split breaks to complete.
           Public Property NumberHoursToQuery As Integer = 3
           ''' <summary>
           ''' The defaults are 0.5 seconds (500 ms) for the discrepancy flag and 5 minutes (300
           ''' seconds) for the longest split break.
           ''' </summary>
           Public Property FlagDiscrepancyDuration As TimeSpan = TimeSpan.FromSeconds(0.5)
           Public Property MaxSplitBreakDuration As TimeSpan = TimeSpan.FromMinutes(5)

           Public Property IsSplitBreakTimeStretchingEnabled As Boolean = False

           Public Property IsSplitGroupTimeStretchingEnabled As Boolean = True
           ''' <summary>
           ''' An Integer, unlike the Double percentages in AutoTrimSettings, so only whole
           ''' percentages such as the default 10 can be held.
           ''' </summary>
           Public Property MaxSplitGroupTimeStretchPercentage As Integer = 10

           ''' <summary>
           ''' No initializer, so the field starts at the enum's zero value.
           ''' </summary>
           Private _SplitBreakNowPlaying As SplitBreakNowPlayingEnum
           Public Property SplitBreakNowPlaying As SplitBreakNowPlayingEnum
               Get
                   Return _SplitBreakNowPlaying
               End Get
               Set
                   ' NotifyPropertyChanged here is not declared in this class, so it comes from
                   ' SettingsBase.
                   If _SplitBreakNowPlaying.Equals(Value) Then
                       Return
                   End If
                   _SplitBreakNowPlaying = Value
                   NotifyPropertyChanged(NameOf(SplitBreakNowPlaying))
               End Set
           End Property

           ''' <summary>
           ''' A Const is compiled into every assembly that reads it, so changing the text requires
           ''' rebuilding those assemblies.
           ''' </summary>
           Public Const SELECTED_BREAKS_OPTOUT_STRING As String = "**ALLOWOPTOUT**"


           Private _SendSelectiveCombinedSplitBreakNowPlayingDuration As Boolean
           ''' <summary>
           ''' Only used if the combined duration is being sent.  This means only selected breaks will be included in the combined duration.
           ''' </summary>
           ''' <value></value>
           ''' <returns></returns>
           Public Property SendSelectiveCombinedSplitBreakNowPlayingDuration As Boolean
               Get
                   Return _SendSelectiveCombinedSplitBreakNowPlayingDuration
               End Get
               Set
                   ' Same early-return check as the other setters, written as a single-line If.
                   If _SendSelectiveCombinedSplitBreakNowPlayingDuration.Equals(Value) Then Return
                   _SendSelectiveCombinedSplitBreakNowPlayingDuration = Value
                   NotifyPropertyChanged(NameOf(SendSelectiveCombinedSplitBreakNowPlayingDuration))
               End Set
           End Property


           ''' <summary>
           ''' Fixes this connection's type at NetworkSplit.
           ''' </summary>
           Public Overrides ReadOnly Property ConnectionType As Connections.ConnectionTypeEnum = Global.GaldeLio.MyriadCore5.Connections.ConnectionTypeEnum.NetworkSplit

           Private _Summary As String = ""

           Public Overrides ReadOnly Property Summary As String
               Get
                   Return _Summary
               End Get
           End Property

           ''' <summary>
           ''' ComputerPort and IsEnabled are inherited members. IsEnabled starts False, which
           ''' matches the SplitType rule because _SplitType starts at None, the enum's zero value.
           ''' </summary>
           Public Sub New()
               ComputerPort = 6969
               IsEnabled = False
           End Sub

           ''' <summary>
           ''' Like OcpSettingsClass, the settings string is empty, any input string is accepted
           ''' with True, and no errors are reported.
           ''' </summary>
           Public Overrides Function GetSettingsString() As String
               Return ""
           End Function

           Public Overrides Function SetFromSettingsString(settings As String) As Boolean
               Return True
           End Function

           Public Overrides Function GetSettingsErrors() As String
               Return ""
           End Function


           Private _SplitType As SplitTypeEnum
           Public Property SplitType As SplitTypeEnum
               Get
                   Return _SplitType
               End Get
               Set
                   ' Assigning the current type returns here, so IsEnabled is not recalculated.
                   If _SplitType.Equals(Value) Then
                       Return
                   End If
                   _SplitType = Value
                   ' IsEnabled follows the type: setting Basic makes it True, setting None
                   ' afterwards makes it False. It is set before the notification is raised, so
                   ' handlers see the updated flag.
                   IsEnabled = Not _SplitType = SplitTypeEnum.None
                   NotifyPropertyChanged(NameOf(SplitType))
               End Set
           End Property


           Private _ConnectToSplitMaster As Boolean
           Public Property ConnectToSplitMaster As Boolean
               Get
                   Return _ConnectToSplitMaster
               End Get
               Set
                   If _ConnectToSplitMaster.Equals(Value) Then
                       Return
                   End If
                   _ConnectToSplitMaster = Value
                   NotifyPropertyChanged(NameOf(ConnectToSplitMaster))
               End Set
           End Property


           Private _MasterComputerAddress As String = ""
           Public Property MasterComputerAddress As String
               Get
                   Return _MasterComputerAddress
               End Get
               Set
                   ' When the field is Nothing the check fails and any assignment, even Nothing
                   ' again, notifies. String.Equals is ordinal and case-sensitive, so changing
                   ' "Host" to "host" counts as a change.
                   If _MasterComputerAddress IsNot Nothing AndAlso _MasterComputerAddress.Equals(Value) Then
                       Return
                   End If
                   _MasterComputerAddress = Value
                   NotifyPropertyChanged(NameOf(MasterComputerAddress))
               End Set
           End Property

           ''' <summary>
           ''' Members without explicit values take 0 to 4 in order, so inserting one would renumber
           ''' those after it; VirtualSplit is pinned at 10.
           ''' </summary>
           Public Enum SplitTypeEnum
               None
               Basic
               NetworkSE
               LocalSplits
               RemoteSplitMaster
               ' The names the playout's code (007) gives these values, and the values only it uses.
               VirtualSplit = 10
           End Enum
       End Class


       Public Class NowPlayingSettings
           Implements INotifyPropertyChanged
           Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
           Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
               RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
           End Sub


           ''' <summary>
           ''' SendNextItemsCount, NumberHoursToCheck and ClearOnCurrentItemStopped are
           ''' auto-implemented, default to 1, 2 and True, and change without notification.
           ''' </summary>
           <DataMember()>
           Public Property SendNextItemsCount As Integer = 1

           <DataMember()>
           Public Property NumberHoursToCheck As Integer = 2

           <DataMember()>
           Public Property ClearOnCurrentItemStopped As Boolean = True


           ''' <summary>
           ''' Starts at True, so manual updates are allowed until this is cleared.
           ''' </summary>
           Private _AllowManualUpdate As Boolean = True
           <DataMember()>
           Public Property AllowManualUpdate As Boolean
               Get
                   Return _AllowManualUpdate
               End Get
               Set
                   If _AllowManualUpdate.Equals(Value) Then
                       Return
                   End If
                   _AllowManualUpdate = Value
                   NotifyPropertyChanged(NameOf(AllowManualUpdate))
               End Set
           End Property


           ''' <summary>
           ''' No initializer, so billboard writing starts off (False).
           ''' </summary>
           Private _WriteBillboardFile As Boolean
           <DataMember()>
           Public Property WriteBillboardFile As Boolean
               Get
                   Return _WriteBillboardFile
               End Get
               Set
                   If _WriteBillboardFile.Equals(Value) Then
                       Return
                   End If
                   _WriteBillboardFile = Value
                   NotifyPropertyChanged(NameOf(WriteBillboardFile))
               End Set
           End Property
       End Class

       Public Class LogImportSettings
		Implements INotifyPropertyChanged
		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
		Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		Private _Priority As LogImportPriorityEnum = LogImportPriorityEnum.ImportThenSchedule
		''' <summary>
		''' It has no access modifier, and a property in a class is Public by default in VB. It
		''' starts at ImportThenSchedule and notifies only when a different value is assigned.
		''' </summary>
		<DataMember> Property Priority As LogImportPriorityEnum
			Get
				Return _Priority
			End Get
			Set
				If _Priority.Equals(Value) Then
					Return
				End If
				_Priority = Value
				NotifyPropertyChanged(NameOf(Priority))
			End Set
		End Property


	End Class

#End Region
#Region "Public Functions"

#End Region
#Region "Private Variables"

#End Region

#Region "Private Functions"

#End Region
End Class
