Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5
Namespace Schedule
	Public Class Clock
		Implements INotifyPropertyChanged

		#Region "NotifyChanged"

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

		''' <summary>
		''' Sends a message to the ViewModel that a property has changed.
		''' </summary>
		''' <param name="propName">(Required) The property name that has changed. Do not use literal strings. Visual Studio will automatically convert the property name to string when ReSharper is installed.</param>
		Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
			' The delegate is copied to a local first, so a handler removed between the test and
			' the call does not cause a call on Nothing.
			Dim Handler As PropertyChangedEventHandler = PropertyChangedEvent

			If Handler IsNot Nothing Then
				Handler(Me, New PropertyChangedEventArgs(propName))
			End If
		End Sub

		#End Region

		#Region "Properties"

		Private _ClockReference As Integer
		Public Property ClockReference As Integer
			Get
				Return _ClockReference
			End Get

			Set(value As Integer)
				If Not _ClockReference.Equals(value) Then
					_ClockReference = value
					NotifyPropertyChanged("ClockReference")
				End If
			End Set
		End Property

		Private _StationId As Integer = 0
		Public Property StationId As Integer
			Get
				Return _StationId
			End Get

			Set(value As Integer)
				If Not _StationId.Equals(value) Then
					_StationId = value
					NotifyPropertyChanged("StationId")
				End If
			End Set
		End Property

		Private _ClockName As String
		Public Property ClockName As String
			Get
				Return _ClockName
			End Get

			Set(value As String)
				' While no name is stored, every assignment raises the event, including assigning
				' Nothing.
				If _ClockName Is Nothing OrElse Not _ClockName.Equals(value) Then
					_ClockName = value
					NotifyPropertyChanged("ClockName")
				End If
			End Set
		End Property

		Private _BackColor As Windows.Media.Color?
		Public Property BackColor As Windows.Media.Color?
			Get
				Return _BackColor
			End Get

			Set(value As Windows.Media.Color?)
				' While no colour is stored, every assignment raises the event.
				If (Not _BackColor.HasValue) OrElse Not _BackColor.Equals(value) Then
					_BackColor = value
					NotifyPropertyChanged("BackColor")
				End If
			End Set
		End Property

		''' <summary>
		''' HourMode is cast to DbCoreShared.QaeModeEnum by numeric value when items are configured,
		''' so these values must keep matching that enum's values.
		''' </summary>
		Public Enum AvailableHourModes
			LiveAssist = 1
			AutoFade = 3
		End Enum

		Private _HourMode As AvailableHourModes = AvailableHourModes.AutoFade
		Public Property HourMode As AvailableHourModes
			Get
				Return _HourMode
			End Get

			Set(value As AvailableHourModes)
				If Not _HourMode.Equals(value) Then
					_HourMode = value
					NotifyPropertyChanged("HourMode")
				End If
			End Set
		End Property

		Private _StationRulesReference As Integer
		Public Property StationRulesReference As Integer
			Get
				Return _StationRulesReference
			End Get

			Set(value As Integer)
				If Not _StationRulesReference.Equals(value) Then
					_StationRulesReference = value
					NotifyPropertyChanged("StationRulesReference")
				End If
			End Set
		End Property

		Public Enum ClockTypeEnum
			SimpleClock = 0
			AdvancedClock = 1
			LogImportClock = 2
		End Enum

		Private _ClockType As ClockTypeEnum = ClockTypeEnum.SimpleClock
		Public Property ClockType As ClockTypeEnum
			Get
				Return _ClockType
			End Get

			Set(value As ClockTypeEnum)
				If Not _ClockType.Equals(value) Then
					_ClockType = value
					NotifyPropertyChanged("ClockType")
				End If
			End Set
		End Property

		''' <summary>
		''' Given a clock where <see cref="ClockType"/> is <see cref="ClockTypeEnum.SimpleClock"/>, converts the clock to an Advanced Clock by generating
		''' what clock items would appear.
		''' </summary>
		''' <returns>A Boolean value indicating whether the conversion was successful.</returns>
		''' <remarks>This method changes the value of the clock's <see cref="ClockType"/>. It should be called on a copy of the Clock made using
		''' <see cref="TypeExtensions.Clone(Of tType)"/>.</remarks>
		Public Function ConvertToAdvancedClock(database As MyriadDatabase) As Boolean
			' Only an advanced clock is refused. Simple and log-import clocks are both converted.
			If ClockType = ClockTypeEnum.AdvancedClock Then Return False

			Dim newItems = New List(Of LogItem)()
			Dim log As ILog = database.GetSharedPlayoutLog(StationId, False)
			' Returning here leaves ClockItems and ClockType unchanged.
			If log Is Nothing Then Return False

			Dim attributesStationId = log.AttributesStationId
			' Generated songs and links take their chain type from the station's log editing
			' setting.
			Dim chainType = If(log.StationSettings.LogEditing.NewItemsStopAtEnd, LogItemChainTypeEnum.StopAtEndAllowAutoStop, LogItemChainTypeEnum.StayAtBeginningAutoStop)

			Dim currentDuration As TimeSpan = TimeSpan.Zero

			' clear items in clock
			ClockItems.Clear()

			With Settings
				' set start of clock to media item, if not null
				If .UseStartWithMediaId Then
					Dim startMedia = database.Media.ReadItem(.StartWithMediaId, attributesStationId, MediaItem.AdditionalInfoEnum.None, True, False)
					Dim firstItem = log.GetNewLogItemFromMediaItem(startMedia)

					If firstItem IsNot Nothing Then
						ConfigureExistingLogItem(firstItem, database)

						' add new item to list
						newItems.Add(firstItem)
						' calculate total duration
						currentDuration += max(firstItem.ActualLength, TimeSpan.Zero)
					End If

				End If

				' set start of clock to auto hook if option is selected
				If .UseStartAutoHook Then
					Dim hook = New LogItem With {
						.ItemType = MyriadItemTypes.AutoHook
					}
					' ConfigureExistingLogItem is used rather than ConfigureNewLogItem so that the
					' station's default auto-hook settings are not written. The clock's own
					' StartAutoHook settings are serialised into slot 1 before
					' PopulateAutoHookLogItem reads them.
					ConfigureExistingLogItem(hook, database)

					hook.InformationString(1) = Newtonsoft.Json.JsonConvert.SerializeObject(.StartAutoHook)
					log.PopulateAutoHookLogItem(hook, False)

					newItems.Add(hook)
					currentDuration += max(hook.ActualLength, TimeSpan.Zero)
				End If

				' add item to end
				' => UseFinishWithMediaId
				' use media id, if not null
				Dim lastItem As LogItem = Nothing
				' The finish item's length is counted before the fill loop so the songs only fill
				' the remaining time, but the item is appended after the loop so it ends the
				' clock.
				If .UseFinishWithMediaId Then
					Dim finishMedia = database.Media.ReadItem(.FinishWithMediaId, attributesStationId, MediaItem.AdditionalInfoEnum.None, True, False)
					lastItem = log.GetNewLogItemFromMediaItem(finishMedia)

					If lastItem IsNot Nothing Then
						ConfigureExistingLogItem(lastItem, database)
						If lastItem IsNot Nothing Then currentDuration += max(lastItem.ActualLength, TimeSpan.Zero)
					End If
				End If

				' add links at regular intervals
				' => UseAutoAddLinkInterval
				Dim songCountBetweenLinks = 0

				' Worked example: with a 60 minute minimum, no start or finish items and no links,
				' songs of 210 s each give 17 songs at 3570 s, still short, so an 18th is added
				' for 3780 s. The clock may overrun the minimum by up to one song plus one link.
				While currentDuration < .MinimumDuration
					' The link check runs before each song, so a link is never the last generated
					' item. An AutoAddLinkInterval of 0 or less puts a link before every song.
					If .UseAutoAddLinkInterval AndAlso (songCountBetweenLinks >= .AutoAddLinkInterval) Then
						Dim newLink = GetNewLogItem(MyriadItemTypes.Link, chainType, database)

						newItems.Add(newLink)
						currentDuration += max(newLink.ActualLength, TimeSpan.Zero)
						songCountBetweenLinks = 0
					End If

					Dim newSong = GetNewLogItem(MyriadItemTypes.Song, chainType, database)
					newItems.Add(newSong)
					currentDuration += max(newSong.ActualLength, TimeSpan.Zero)
					songCountBetweenLinks += 1
				End While

				' add item to end of clock if it exists
				If Not lastItem Is Nothing Then
					newItems.Add(lastItem)
				End If

				' repopulate list
				ClockItems.AddRange(newItems)

				' set clock type at the end because this seems to reset the clock
				ClockType = ClockTypeEnum.AdvancedClock
			End With

			Return True

		End Function

		Public Function GetNewLogItem(itemType As MyriadItemTypes, newChainType As LogItemChainTypeEnum, database As MyriadDatabase) As LogItem
			If Settings Is Nothing Then Return Nothing

			Dim newItem = New LogItem With {
				.ItemType = itemType,
				.ChainType = newChainType
			}

			ConfigureNewLogItem(newItem, database)
			Return newItem
		End Function

		Public Sub ConfigureNewLogItem(item As LogItem, database As MyriadDatabase)
			If item Is Nothing Then Return

			' add defaults here
			With item
				Select Case .ItemType

					Case MyriadItemTypes.Element
						.Information(1) = 90

					Case MyriadItemTypes.AutoHook
						' With no shared playout log, a new auto hook is left without station
						' defaults.
						Dim log As ILog = database.GetSharedPlayoutLog(StationId, False)
						If log IsNot Nothing Then
							.InformationString(1) = Newtonsoft.Json.JsonConvert.SerializeObject(log.StationSettings.AutoHooks.Defaults)
							log.PopulateAutoHookLogItem(item, False)
						End If

					Case MyriadItemTypes.Song
						.ActualLength = TimeSpan.FromSeconds(210)
						' Slots 2 to 5 start at -1. For images, ConfigureExistingLogItem looks up
						' slot 2 only when it is 0 or more, so a new image skips that lookup.
						For i As Integer = 2 To 5
							.Information(i) = -1
						Next

					Case MyriadItemTypes.Link
						.ActualLength = TimeSpan.FromSeconds(10)
						For i As Integer = 2 To 5
							.Information(i) = -1
						Next

					Case MyriadItemTypes.Playlist, MyriadItemTypes.Image, MyriadItemTypes.Events
						For i As Integer = 2 To 5
							.Information(i) = -1
						Next

					Case MyriadItemTypes.Marker
						.Information(1) = 1
						.Information(2) = 1

					Case MyriadItemTypes.ExternalGallery
						.ItemReference = "twitface"

					Case MyriadItemTypes.Title
						.Information(1) = 1

					Case MyriadItemTypes.Live
						.Information(1) = 0

				End Select

				' set MediaId to -1 if this isn't already set and it's a media code
				If MediaEngCoreShared.IsMyriadTypeMediaItem(.ItemType) AndAlso .MediaId = 0 Then .MediaId = -1
			End With

			' New items also go through the existing-item steps, so titles, the MediaId
			' placeholder and the hour mode are set in one place.
			ConfigureExistingLogItem(item, database)
		End Sub

		''' <summary>
		''' Runs on stored items as well as new ones. It only refreshes titles, the MediaId
		''' placeholder for media types, the image category description and the hour mode.
		''' </summary>
		Public Sub ConfigureExistingLogItem(item As LogItem, database As MyriadDatabase)
			If item Is Nothing Then Return

			With item
				Select Case .ItemType

					Case MyriadItemTypes.ExternalGallery
						.ItemTitle = .InformationString(1)

					Case MyriadItemTypes.Execute
						database.ScheduleStorage.UpdateClockLineTitle(StationId, item)

					Case MyriadItemTypes.Marker
						database.ScheduleStorage.UpdateClockLineTitle(StationId, item)

					Case MyriadItemTypes.Live
						database.ScheduleStorage.UpdateClockLineTitle(StationId, item)

				End Select

				Select Case .ItemType
					Case MyriadItemTypes.Song, MyriadItemTypes.Link, MyriadItemTypes.Playlist, MyriadItemTypes.Events

						If .MediaId = 0 Then
							.MediaId = -1
						End If

					Case MyriadItemTypes.Image
						If .Information(2) >= 0 Then
							Dim item2 = database.GetStationAttribute(StationId, MediaItemTypes.Image, AttributeTypeInfo.AttributesTypeEnum.Type, CInt(.Information(2)))

							If Not item2 Is Nothing Then
								.InformationString(2) = item2.Description
							End If
						End If
				End Select

				' Every configured item takes the clock's hour mode at that moment. Changing
				' HourMode later does not update items that are already in ClockItems.
				.ParentSectionHourMode = CType(HourMode, DbCoreShared.QaeModeEnum)
			End With
		End Sub

		Private _Settings As ClockSettings = New ClockSettings
		Public Property Settings As ClockSettings
			Get
				' The getter never returns Nothing. Assigning Nothing is replaced by a fresh
				' ClockSettings on the next read.
				If _Settings Is Nothing Then _Settings = New ClockSettings

				Return _Settings
			End Get

			Set
				If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
					_Settings = value
					NotifyPropertyChanged("Settings")
				End If
			End Set
		End Property

		Private _SongCategoryRules As Dictionary(Of Integer, RuleSet)
		Public Property SongCategoryRules As Dictionary(Of Integer, RuleSet)
			Get
				' As with Settings, a fresh empty dictionary replaces Nothing on read.
				If _SongCategoryRules Is Nothing Then _SongCategoryRules = New Dictionary(Of Integer, RuleSet)

				Return _SongCategoryRules
			End Get

			Set
				If _SongCategoryRules Is Nothing OrElse Not _SongCategoryRules.Equals(value) Then
					_SongCategoryRules = value
					NotifyPropertyChanged("SongCategoryRules")
				End If
			End Set
		End Property

		Private _LinkCategoryRules As Dictionary(Of Integer, RuleSet)
		Public Property LinkCategoryRules As Dictionary(Of Integer, RuleSet)
			Get
				If _LinkCategoryRules Is Nothing Then _LinkCategoryRules = New Dictionary(Of Integer, RuleSet)

				Return _LinkCategoryRules
			End Get

			Set
				If _LinkCategoryRules Is Nothing OrElse Not _LinkCategoryRules.Equals(value) Then
					_LinkCategoryRules = value
					NotifyPropertyChanged("LinkCategoryRules")
				End If
			End Set
		End Property

		''' <summary>
		''' The existing rules are cleared before the new ones are read. Two Song Type attributes
		''' with the same AttributeNumber make Dictionary.Add throw, leaving the set only partly
		''' filled.
		''' </summary>
		Public Sub PopulateAllSongRuleSetsFromAttributes(attributes As List(Of StationAttribute))
			SongCategoryRules.Clear()

			For Each stationAttribute In attributes.Where(Function(a) a.ItemType = MediaItemTypes.Song AndAlso a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Type).OrderBy(Function(a) a.AttributeNumber)
				SongCategoryRules.Add(stationAttribute.AttributeNumber, New RuleSet(MediaItemTypes.Song, RuleSet.SetTypeEnum.ClockCategory, ClockReference, stationAttribute.AttributeNumber))
			Next
		End Sub

		''' <summary>
		''' The same rules as for songs apply here, using Link attributes.
		''' </summary>
		Public Sub PopulateAllLinkRuleSetsFromAttributes(attributes As List(Of StationAttribute))
			LinkCategoryRules.Clear()

			For Each stationAttribute In attributes.Where(Function(a) a.ItemType = MediaItemTypes.Link AndAlso a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Type).OrderBy(Function(a) a.AttributeNumber)
				LinkCategoryRules.Add(stationAttribute.AttributeNumber, New RuleSet(MediaItemTypes.Link, RuleSet.SetTypeEnum.ClockCategory, ClockReference, stationAttribute.AttributeNumber))
			Next
		End Sub

		#End Region

		#Region "State"

		#End Region

		#Region "Items, tabs and headers"

		Private ReadOnly _ClockItems As New ObservableCollection(Of LogItem)
		Public ReadOnly Property ClockItems As ObservableCollection(Of LogItem)
			Get
				Return _ClockItems
			End Get
		End Property

		#End Region

		#Region "Hour mode"

		#End Region

		#Region "Initialisation"
		Public Sub New()
			MyBase.New()
		End Sub

		''' <param name="stationId">The station ID.</param>
		Public Sub New(stationId As Integer)
			MyBase.New()
			Me.StationId = stationId
		End Sub

		#End Region

		Public Function GetMetricsProperties() As Dictionary(Of String, String)
			Dim properties = New Dictionary(Of String, String) From {
				{"clockName", ClockName},
				{"hourMode", HourMode.ToString()},
				{"clockType", ClockType.ToString()}
			}

			' This collects the RuleNumber values across all rule sets, not category numbers, and
			' removes duplicates before sorting. With no rules, the key is still written with an
			' empty string.
			Dim songCategoriesInUse As List(Of RuleBase.RuleNumberEnum) = SongCategoryRules.Values.SelectMany(Function(r) r.Rules, Function(r, n) n.RuleNumber).Distinct().OrderBy(Function(RuleNumber) RuleNumber).ToList()
			If songCategoriesInUse IsNot Nothing Then properties("songCategoriesInUse") = String.Join(",", songCategoriesInUse.ToArray())

			Dim linkCategoriesInUse As List(Of RuleBase.RuleNumberEnum) = LinkCategoryRules.Values.SelectMany(Function(r) r.Rules, Function(r, n) n.RuleNumber).Distinct().OrderBy(Function(RuleNumber) RuleNumber).ToList()
			If linkCategoriesInUse IsNot Nothing Then properties("linkCategoriesInUse") = String.Join(",", linkCategoriesInUse.ToArray())

			Return properties
		End Function

		Public Function GetMetricsMetrics() As Dictionary(Of String, Double)
			Dim metrics As New Dictionary(Of String, Double)()

			' clock settings
			With Me.Settings
				metrics.Add("minimumDuration", .MinimumDuration.TotalMilliseconds)

				' The key is present only when the link interval is in use, so consumers must
				' allow it to be absent.
				If .UseAutoAddLinkInterval Then metrics.Add("autoAddLinkInterval", CDbl(.AutoAddLinkInterval))
				' CDbl of a Boolean in Visual Basic gives -1 for True and 0 for False, so these
				' two metrics read -1 when the option is on.
				metrics.Add("useStartWithMediaId", CDbl(.UseStartWithMediaId))
				metrics.Add("useFinishWithMediaId", CDbl(.UseFinishWithMediaId))
				' Only categories with a positive weighting are counted.
				metrics.Add("numberSongCategories", CDbl(.SongCategoryWeightings.Where(Function(c) c.Weighting > 0).Count()))
				metrics.Add("numberLinkCategories", CDbl(.LinkCategoryWeightings.Where(Function(c) c.Weighting > 0).Count()))
			End With

			' clock items
			metrics.Add("clockItemsCount", CDbl(Me.ClockItems.Count))

			' numberOfSongsWithAttributes (must have and must not have)
			' numberOfLinksWithAttributes (as above)
			For Each itemType In {MyriadItemTypes.Link, MyriadItemTypes.Song}
				For Each attributeType As AttributeTypeInfo.AttributesTypeEnum In [Enum].GetValues(GetType(AttributeTypeInfo.AttributesTypeEnum))
					' An item counts once per attribute type however many attributes it has. Keys
					' are written only for nonzero counts, as in "Song.MustHave{type}Count".
					Dim mustHaveCount As Integer = Me.ClockItems.Where(Function(i) i.ItemType = itemType AndAlso i.SchedulerSettings.ShouldSerializeItemAttributes() AndAlso i.SchedulerSettings.GetScheduledAttributes(attributeType).Count > 0).Count()
					If mustHaveCount > 0 Then metrics($"{itemType.ToString()}.MustHave{attributeType.ToString()}Count") = CDbl(ToInvariantString(mustHaveCount))

					Dim mustNotHaveCount As Integer = Me.ClockItems.Where(Function(i) i.ItemType = itemType AndAlso i.SchedulerSettings.ShouldSerializePreventedAttributes() AndAlso i.SchedulerSettings.GetPreventedAttributes(attributeType).Count > 0).Count()
					If mustNotHaveCount > 0 Then metrics($"{itemType.ToString()}.MustNotHave{attributeType.ToString()}Count") = CDbl(ToInvariantString(mustNotHaveCount))
				Next
			Next

			Return metrics
		End Function

		''' <summary>
		''' Gets a value indicating whether the clock has an ask-year item.
		''' </summary>
		''' <returns>true if at least one clock item is of <see cref="MyriadItemTypes.Song"/> type and has a starting year that
		''' is negative.</returns>
		''' <remarks>This is used to display a warning to users, because it is no longer possible, since MyriadPRO 5.31, to configure
		''' items that will not play when ask-year books are present in the log.</remarks>
		Public Function HasAskYear() As Boolean
			' Items or scheduler settings that are Nothing are skipped. The second StartYear read
			' happens only after the first has proved it is not Nothing.
			Return Me.ClockItems?.Any(Function(i) i?.SchedulerSettings?.StartYear IsNot Nothing AndAlso i.SchedulerSettings.StartYear < 0)
		End Function
	End Class
End Namespace
