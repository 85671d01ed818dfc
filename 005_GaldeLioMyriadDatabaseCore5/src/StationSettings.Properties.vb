' Gives a station's settings object its database-backed key/value access and its typed groups of
' sub-settings. StringSetting (the default indexer) and NumericSetting each open a new connection
' from the stored MyriadDatabase. They query the StationSettings table by the current StationId
' and item name, and fall back to a default when the value is missing, null, of the wrong type or
' fails to read. Their setters pass the write to WriteStringSettingToDatabase or
' WriteNumericSettingToDatabase on a new connection and discard any error. ReadAllStringSettings
' matches items with a LIKE pattern, and the item-type colour helpers all look up the
' MyriadItemTypeDetails collection, which GetNewMyriadItemTypeDetails can build. StationId and
' MyriadDatabase must be set before any read or write does anything useful.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Windows.Media

Imports GaldeLio.MyriadDatabaseCore5.Stations.Settings
Imports GaldeLio.MyriadDatabaseCore5.Stations.Settings.Connections
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class StationSettings
	Implements INotifyPropertyChanged

	Public Shared ReadOnly Property MaxOcpPortNumber As Integer
		Get
			Return _MaxOcpPortNumber
		End Get
	End Property

#Region "Read and Write String and Numeric setting values"

	''' <summary>
	''' Reads a string value for the station from the database
	''' </summary>
	''' <param name="settingName">The station setting name</param>
	''' <param name="defaultValue">The default value; an error occurs if the value cannot be returned and this is used instead</param>
	''' <returns>The string value of the setting or the default value if the value is not available</returns>
	Default Public Property StringSetting(ByVal settingName As String, ByVal defaultValue As String) As String
		Get
			Dim StationSettingsQuery As String
			' With no database this getter returns an empty string rather than defaultValue, so a
			' caller's default is not seen in this case; NumericSetting returns its default here
			' instead.
			If _MyriadDatabase Is Nothing Then
				Return ""
			End If

			' Turning a Nothing default into an empty string means every fallback path below
			' returns a non-null string.
			If defaultValue Is Nothing Then
				defaultValue = ""
			End If

			Try
				' Each read opens its own connection and the Using block disposes it, so separate
				' reads share no connection state.
				Using conn = _MyriadDatabase.GetNewDbConnection(False)
					StationSettingsQuery = "SELECT [StringValue] FROM [StationSettings]" _
						& " WHERE [StationId]=@StationId" _
						& " AND [Item]=@settingName"

					' The station id and item name travel as parameters, with the item name typed
					' as NVarChar, so setting names are never spliced into the SQL text.
					Using cmd As New SqlCommand(StationSettingsQuery, conn)
						cmd.Parameters.AddWithValue("@StationId", _StationId)
						cmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = settingName

						Try
							' ExecuteScalar gives Nothing when no row matches and DBNull when the
							' row exists but StringValue is null; both cases return defaultValue.
							Dim value As Object = cmd.ExecuteScalar()

							' If the value is DbNull, it's probably best to leave the stored value as it it ...
							If value Is Nothing OrElse IsDBNull(value) Then
								Return defaultValue
							End If

							' TryCast returns Nothing for a non-string column value, which also
							' falls back to defaultValue instead of throwing.
							Dim stringValue As String = TryCast(value, String)

							If stringValue Is Nothing Then
								Return defaultValue
							End If

							Return stringValue

						Catch ex As Exception
							' A failure while running the query returns defaultValue, but a
							' failure opening the connection reaches the outer catch and returns
							' an empty string. For example, with default "X" a bad query gives "X"
							' while an unreachable server gives "".
							Return defaultValue
						Finally
							' The Finally block closes the connection even after a Return inside
							' the Try, before the Using block disposes it.
							conn.Close()
						End Try
					End Using
				End Using
			Catch ex As Exception
				Return ""
			End Try
		End Get

		Set(ByVal value As String)
			If _MyriadDatabase Is Nothing Then
				Exit Property
			End If

			' Both the value and the default are normalised to empty strings so the writer never
			' receives Nothing.
			If value Is Nothing Then
				value = ""
			End If

			If defaultValue Is Nothing Then
				defaultValue = ""
			End If

			Try
				Using conn = _MyriadDatabase.GetNewDbConnection(False)
					' Any exception, including a failure to open the connection, is swallowed by
					' the empty catch, so a setter call gives no sign that the write failed.
					WriteStringSettingToDatabase(conn, settingName, value, defaultValue, True)
				End Using
			Catch ex As Exception
			End Try
		End Set
	End Property

	''' <summary>
	''' Reads a numeric value for the station from the database
	''' </summary>
	''' <param name="settingName">The station setting name</param>
	''' <param name="defaultValue">The default value; an error occurs if the value cannot be returned and this is used instead</param>
	''' <returns>The numeric value of the setting or the default value if the value is not available</returns>
	Public Property NumericSetting(ByVal settingName As String, ByVal defaultValue As Double) As Double
		Get
			Dim StationSettingsQuery As String
			' Unlike the string getter, a missing database returns the caller's default.
			If _MyriadDatabase Is Nothing Then
				Return defaultValue
			End If

			Try
				Using conn = _MyriadDatabase.GetNewDbConnection(False)
					StationSettingsQuery = "SELECT [NumericValue] FROM [StationSettings]" _
						& " WHERE [StationId]=@StationId" _
						& " AND [Item]=@settingName"

					Using cmd As New SqlCommand(StationSettingsQuery, conn)
						cmd.Parameters.AddWithValue("@StationId", _StationId)
						cmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = settingName

						Try
							Dim value As Object = cmd.ExecuteScalar()

							' If the value is DbNull, it's probably best to leave the stored value as it it ...
							If value Is Nothing OrElse IsDBNull(value) Then
								Return defaultValue
							End If

							' IsNumeric accepts any value that converts to a number. A stored 12
							' comes back as 12.0, and anything non-numeric drops through to
							' defaultValue.
							If IsNumeric(value) Then
								Return CDbl(value)
							End If

							Return defaultValue

						Catch ex As Exception
							Return defaultValue
						Finally
							conn.Close()
						End Try
					End Using
				End Using
			Catch ex As Exception
				' Connection failures also yield defaultValue here, so every failure path of this
				' getter returns the same fallback.
				Return defaultValue
			End Try
		End Get
		Set(ByVal Value As Double)
			If _MyriadDatabase Is Nothing Then
				Exit Property
			End If

			Try
				Using conn = _MyriadDatabase.GetNewDbConnection(False)
					' No null normalisation is needed for a Double. Errors are discarded in the
					' same way as in the string setter.
					WriteNumericSettingToDatabase(conn, settingName, Value, defaultValue, True)
				End Using
			Catch ex As Exception
			End Try
		End Set
	End Property

	''' <summary>
	''' Reads all string value settings for the station that match the given pattern from the database
	''' </summary>
	''' <param name="pattern">The string search match to be applied to the database search</param>
	''' <returns>The dictionary of string settings or Nothing in case of an error</returns>
	Public Function ReadAllStringSettings(ByVal pattern As String) As Dictionary(Of String, String)
		Dim StationSettingsQuery As String
		' Nothing signals no database or a failure; an empty dictionary means the query ran but no
		' item matched.
		If _MyriadDatabase Is Nothing Then
			Return Nothing
		End If

		Try
			Using conn = _MyriadDatabase.GetNewDbConnection(False)
				' The pattern is used as a SQL LIKE expression, so the caller supplies the
				' wildcards; for example, "Weather%" matches every item whose name starts with
				' Weather. Rows arrive sorted by Item.
				StationSettingsQuery = "SELECT [Item],[StringValue] FROM [StationSettings]" _
					& " WHERE [StationId]=@StationId" _
					& " AND [Item] LIKE @pattern" _
					& " ORDER BY Item"

				Using cmd As New SqlCommand(StationSettingsQuery, conn)
					cmd.Parameters.AddWithValue("@StationId", _StationId)
					cmd.Parameters.Add("@pattern", SqlDbType.NVarChar).Value = pattern

					Try
						Dim result As New Dictionary(Of String, String)
						Using dr As SqlDataReader = DatabaseFn.ExecuteReaderRetry(cmd, 5, 250)
							While dr.Read()
								Try
									' SafeItem maps a null column to an empty string. A repeated
									' key makes Add throw, and the per-row catch ignores that, so
									' the first row for a key is kept and later ones are dropped.
									result.Add(DatabaseFn.SafeItem(dr, "Item", ""), DatabaseFn.SafeItem(dr, "StringValue", ""))
								Catch ex As Exception

								End Try
							End While
							' Returning inside the Using block disposes the reader first, and the
							' Finally block then closes the connection.
							Return result

						End Using

					Catch ex As Exception
						' Any failure while reading discards the rows collected so far and returns
						' Nothing, never a partial dictionary.
						Return Nothing
					Finally
						conn.Close()
					End Try
				End Using
			End Using
		Catch ex As Exception
			Return Nothing
		End Try

	End Function
#End Region

#Region "References to subsidiary classes"
	<DataMember>
	Public Property Qae As QaeSettings
		Get
			Return _Qae
		End Get
		Set(value As QaeSettings)
			' The value is stored and the change is raised when the current value is Nothing or
			' not Equal to the new one. A Nothing-to-Nothing assignment therefore still raises
			' PropertyChanged. The same pattern repeats for the other sub-settings below.
			If _Qae Is Nothing OrElse Not _Qae.Equals(value) Then
				_Qae = value
				NotifyPropertyChanged("Qae")
			End If
		End Set
	End Property

	<DataMember>
	Public Property AutoTrim As AutoTrimSettings
		Get
			Return _AutoTrim
		End Get
		Set(value As AutoTrimSettings)
			If _AutoTrim Is Nothing OrElse Not _AutoTrim.Equals(value) Then
				_AutoTrim = value
				NotifyPropertyChanged("AutoTrim")
			End If
		End Set
	End Property

	<DataMember>
	Public Property MyriadItemTypeDetails As ObservableCollection(Of MyriadItemTypeDetailsClass)
		Get
			Return _MyriadItemTypeDetails
		End Get
		Set(value As ObservableCollection(Of MyriadItemTypeDetailsClass))
			' Only replacing the whole collection raises PropertyChanged here. Changes to its
			' items are reported by ObservableCollection's own collection events.
			If _MyriadItemTypeDetails Is Nothing OrElse Not _MyriadItemTypeDetails.Equals(value) Then
				_MyriadItemTypeDetails = value
				NotifyPropertyChanged("MyriadItemTypeDetails")
			End If
		End Set
	End Property

	''' <summary>
	''' Shared so default details can be built without a station instance. The entries added
	''' explicitly are listed first, and the loop below fills in every other item type.
	''' </summary>
	Public Shared Function GetNewMyriadItemTypeDetails() As List(Of MyriadItemTypeDetailsClass)
		Dim lst As New List(Of MyriadItemTypeDetailsClass)

		With lst
			' One colour value is shared by several item types, so those rows always start out
			' with the same background.
			Dim bgSplitGroup As Color = HelperWpf.GetFromOaColor(&HCFFFCF&)

			' My defult details (overrides the default details below)
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.Song, True, True, True, HelperWpf.GetFromOaColor(&HB4B4FA&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.Link, True, False, False, bgSplitGroup, Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.Comment, True, True, False, HelperWpf.GetFromOaColor(&HC0FFFF&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.Live, True, True, False, bgSplitGroup, Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.MicBreak, True, False, False, HelperWpf.GetFromOaColor(&HFFFFFF&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.AdvertMarker, True, False, False, bgSplitGroup, Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.ProgrammeMarker, True, False, False, bgSplitGroup, Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.SliderPoint, True, False, False, bgSplitGroup, Colors.Black))
			' From here on the entries use the constructor that takes only the item type and two
			' colours.
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.Voicetrack, bgSplitGroup, Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.SweeperGroup, HelperWpf.GetFromOaColor(&HC0FFFF&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.AdvertFolder, HelperWpf.GetFromOaColor(&HA6310B&), Colors.White))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.Movement, HelperWpf.GetFromOaColor(&H67CF63&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.ProgrammeStart, HelperWpf.GetFromOaColor(&H87EF83&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.ProgrammeChapter, HelperWpf.GetFromOaColor(&H67CF63&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.CommercialBreak, HelperWpf.GetFromOaColor(&HD9FFFF&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.CommercialGroup, HelperWpf.GetFromOaColor(&H5096FF&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.PartnerGroup, HelperWpf.GetFromOaColor(&HEBBDBD&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.Tease, HelperWpf.GetFromOaColor(&HEBBDBD&), Colors.Black))
			.Add(New MyriadItemTypeDetailsClass(MyriadItemTypes.Separator, Colors.AliceBlue, Colors.Black)) ' This will be overridden as Transparent, which has the wrong effect on the Log and it is used for UI spacing, so we want it to be invisible on the background in the Log
		End With

		' Every enum value except Missing and NotAvailable gets an entry. The two empty Case
		' branches skip those two values, so lookups for them fall back to the helper defaults.
		For Each itm As Object In [Enum].GetValues(GetType(MyriadItemTypes))
			' The boxed enum value is converted to Integer and then implicitly back to
			' MyriadItemTypes.
			Dim itemType As MyriadItemTypes = CInt(itm)

			Select Case itemType
				Case MyriadItemTypes.Missing
				Case MyriadItemTypes.NotAvailable
				Case Else
					' Only types without an explicit entry get a LightGray/Black entry, so the
					' explicit colours above are kept.
					Dim myDetails = lst.Where(Function(t) t.ItemType = itemType).Select(Function(t) t).FirstOrDefault
					If myDetails Is Nothing Then
						lst.Add(New MyriadItemTypeDetailsClass(itemType, Colors.LightGray, Colors.Black))
					End If
			End Select
		Next

		Return lst
	End Function

	Public Function GetMyriadItemTypeDetails(ByVal itemType As MyriadItemTypes) As MyriadItemTypeDetailsClass

		' Returns Nothing when no entry matches the type. The LINQ Where call throws if the
		' MyriadItemTypeDetails collection itself is Nothing.
		Return MyriadItemTypeDetails.Where(Function(t) t.ItemType = itemType).Select(Function(t) t).FirstOrDefault
	End Function

	Public Function GetMyriadItemTypeBackColor(ByVal itemType As MyriadItemTypes) As Color
		' With no entry the fallback is White for the background; the text colour helper falls
		' back to Black and the trim check to False.
		Dim details As MyriadItemTypeDetailsClass = GetMyriadItemTypeDetails(itemType)
		If details Is Nothing Then
			Return Colors.White
		End If

		Return details.BackColor
	End Function

	Public ReadOnly Property LinkBackColor As Color
		Get
			Dim details As MyriadItemTypeDetailsClass = GetMyriadItemTypeDetails(MyriadItemTypes.Link)
			If details Is Nothing Then
				' This fallback is the same literal used for the Link entry in
				' GetNewMyriadItemTypeDetails, so the result matches the built defaults either
				' way.
				Return HelperWpf.GetFromOaColor(&HCFFFCF&)
			End If

			Return details.BackColor
		End Get
	End Property

	Public ReadOnly Property SongBackColor As Color ' Songs look dark to black with this as the default background color
		Get
			Dim details As MyriadItemTypeDetailsClass = GetMyriadItemTypeDetails(MyriadItemTypes.Song)
			If details Is Nothing Then
				Return HelperWpf.GetFromOaColor(&HB4B4FA&)
			End If

			Return details.BackColor
		End Get
	End Property
	Public ReadOnly Property SplitAdvertBackColor As Color
		Get
			' This reads the SweeperGroup entry. Its fallback equals the colour given to
			' SweeperGroup in the default list.
			Dim details As MyriadItemTypeDetailsClass = GetMyriadItemTypeDetails(MyriadItemTypes.SweeperGroup)
			If details Is Nothing Then
				Return HelperWpf.GetFromOaColor(&HC0FFFF&)
			End If

			Return details.BackColor
		End Get
	End Property

	Public ReadOnly Property SplitGroupBackColor As Color
		Get
			' This reads the Voicetrack entry. Its fallback equals the shared colour given to
			' Voicetrack in the default list.
			Dim details As MyriadItemTypeDetailsClass = GetMyriadItemTypeDetails(MyriadItemTypes.Voicetrack)
			If details Is Nothing Then
				Return HelperWpf.GetFromOaColor(&HCFFFCF&)
			End If

			Return details.BackColor
		End Get
	End Property

	Public Function GetMyriadItemTypeTextColor(ByVal itemType As MyriadItemTypes) As Color
		Dim details As MyriadItemTypeDetailsClass = GetMyriadItemTypeDetails(itemType)
		If details Is Nothing Then
			Return Colors.Black
		End If

		Return details.TextColor
	End Function

	Public Function IsMyriadItemTypeTrimmable(ByVal itemType As MyriadItemTypes) As Boolean
		' An item type with no details entry is treated as not trimmable.
		Dim details As MyriadItemTypeDetailsClass = GetMyriadItemTypeDetails(itemType)
		If details Is Nothing Then
			Return False
		End If

		Return details.AutoTrimmable
	End Function

	<DataMember>
	Public Property LogDisplay As LogDisplaySettings
		Get
			Return _LogDisplay
		End Get
		Set(value As LogDisplaySettings)
			If _LogDisplay Is Nothing OrElse Not _LogDisplay.Equals(value) Then
				_LogDisplay = value
				NotifyPropertyChanged("LogDisplay")
			End If
		End Set
	End Property

	<DataMember>
	Public Property LogEditing As LogEditingSettings
		Get
			Return _LogEditing
		End Get
		Set(value As LogEditingSettings)
			If _LogEditing Is Nothing OrElse Not _LogEditing.Equals(value) Then
				_LogEditing = value
				NotifyPropertyChanged("LogEditing")
			End If
		End Set
	End Property

	''' <summary>
	''' All tools connections settings
	''' </summary>
	Public Property Connections As ObservableCollection(Of SettingsBase)
		Get
			Return _Connections
		End Get
		Set(value As ObservableCollection(Of SettingsBase))
			If _Connections Is Nothing OrElse Not _Connections.Equals(value) Then
				_Connections = value
				NotifyPropertyChanged("Connections")
			End If
		End Set
	End Property

	<DataMember>
	Public Property Ocp As OcpSettingsClass
		Get
			Return _Ocp
		End Get
		Set(value As OcpSettingsClass)
			If _Ocp Is Nothing OrElse Not _Ocp.Equals(value) Then
				_Ocp = value
				NotifyPropertyChanged("Ocp")
			End If
		End Set
	End Property

	<DataMember>
	Public Property Split As SplitSettingsClass
		Get
			Return _Split
		End Get
		Set(value As SplitSettingsClass)
			If _Split Is Nothing OrElse Not _Split.Equals(value) Then
				_Split = value
				NotifyPropertyChanged("Split")
			End If
		End Set
	End Property

	<DataMember>
	Public Property NowPlaying As NowPlayingSettings
		Get
			Return _NowPlaying
		End Get
		Set(value As NowPlayingSettings)
			If _NowPlaying Is Nothing OrElse Not _NowPlaying.Equals(value) Then
				_NowPlaying = value
				NotifyPropertyChanged("NowPlaying")
			End If
		End Set
	End Property

	<DataMember>
	Public Property LogImport As LogImportSettings
		Get
			Return _LogImport
		End Get
		Set(value As LogImportSettings)
			If _LogImport Is Nothing OrElse Not _LogImport.Equals(value) Then
				_LogImport = value
				NotifyPropertyChanged("LogImport")
			End If
		End Set
	End Property

	<DataMember>
	Public Property MainLogs As LogFilesLocation
		Get
			Return _MainLogs
		End Get
		Set(value As LogFilesLocation)
			' This setter and the AdvertLogs setter assign directly and raise no PropertyChanged,
			' unlike the other sub-settings.
			_MainLogs = value
		End Set
	End Property

	<DataMember>
	Public Property AdvertLogs As LogFilesLocation
		Get
			Return _AdvertLogs
		End Get
		Set(value As LogFilesLocation)
			_AdvertLogs = value
		End Set
	End Property

	Public Function IsAdvertScheduleOrImportEnabled() As Boolean
		' Advert scheduling takes priority. Otherwise advert log import counts only when it is
		' enabled and a file path is present. A sub-setting that is Nothing counts as off.
		If Scheduling IsNot Nothing AndAlso Scheduling.ScheduleAdverts Then
			Return True
		ElseIf AdvertLogs IsNot Nothing AndAlso AdvertLogs.IsImportEnabled AndAlso AdvertLogs.HasFilePath Then
			Return True
		End If
		Return False
	End Function

	<DataMember>
	Public Property SegueEditor As SegueEditorSettingsClass
		Get
			Return _SegueEditor
		End Get
		Set(value As SegueEditorSettingsClass)
			If _SegueEditor Is Nothing OrElse Not _SegueEditor.Equals(value) Then
				_SegueEditor = value
				NotifyPropertyChanged("SegueEditor")
			End If
		End Set
	End Property

	<DataMember>
	Public Property AutoHooks As AutoHookSettingsClass
		Get
			Return _AutoHooks
		End Get
		Private Set(value As AutoHookSettingsClass)
			If _AutoHooks Is Nothing OrElse Not _AutoHooks.Equals(value) Then
				_AutoHooks = value
				NotifyPropertyChanged("AutoHooks")
			End If
		End Set
	End Property

	<DataMember>
	Public Property Scheduling As SchedulingSettings
		Get
			Return _Scheduling
		End Get
		Set(value As SchedulingSettings)
			If _Scheduling Is Nothing OrElse Not _Scheduling.Equals(value) Then
				_Scheduling = value
				NotifyPropertyChanged("Scheduling")
			End If
		End Set
	End Property

	<DataMember>
	Public Property Library As LibrarySettings
		Get
			Return _Library
		End Get
		Set(value As LibrarySettings)
			If _Library Is Nothing OrElse Not _Library.Equals(value) Then
				_Library = value
				NotifyPropertyChanged("Library")
			End If
		End Set
	End Property

	<DataMember>
	Public Property InternetServices As InternetServicesSettings
		Get
			Return _InternetServices
		End Get
		Set(value As InternetServicesSettings)
			If _InternetServices Is Nothing OrElse Not _InternetServices.Equals(value) Then
				_InternetServices = value
				NotifyPropertyChanged("InternetServices")
			End If
		End Set
	End Property

	<DataMember>
	Public Property Weather As WeatherSettings
		Get
			Return _Weather
		End Get
		Set(value As WeatherSettings)
			If _Weather Is Nothing OrElse Not _Weather.Equals(value) Then
				_Weather = value
				NotifyPropertyChanged("Weather")
			End If
		End Set
	End Property

	<DataMember>
	Public Property Traffic As TrafficSettings
		Get
			Return _Traffic
		End Get
		Set(value As TrafficSettings)
			If _Traffic Is Nothing OrElse Not _Traffic.Equals(value) Then
				_Traffic = value
				NotifyPropertyChanged("Traffic")
			End If
		End Set
	End Property
#End Region

#Region "Unique integer values"
	''' <summary>
	''' Gets or sets the station id - do not change it here!
	''' </summary>
	<DataMember>
	Public Property StationId As Integer
		Get
			Return _StationId
		End Get
		Set(value As Integer)
			' Every query in this file filters on this value through _StationId, so changing it
			' points all later reads and writes at another station's rows.
			If Not _StationId.Equals(value) Then
				_StationId = value
				NotifyPropertyChanged("StationId")
			End If
		End Set
	End Property

	<DataMember>
	Public Property SettingsStationId As Integer
		Get
			Return _SettingsStationId
		End Get
		Set(value As Integer)
			' Kept separate from StationId; the settings queries in this file filter only on
			' StationId.
			If Not _SettingsStationId.Equals(value) Then
				_SettingsStationId = value
				NotifyPropertyChanged("SettingsStationId")
			End If
		End Set
	End Property
#End Region

#Region "Reference to the Myriad Database"
	''' <summary>
	''' The internal reference to the MyriadDatabase that loaded this station's details
	''' May be Nothing or a Mock
	''' </summary>
	Public Property MyriadDatabase As MyriadDatabase
		Get
			Return _MyriadDatabase
		End Get
		Private Set(value As MyriadDatabase)
			If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
				_MyriadDatabase = value
				NotifyPropertyChanged("MyriadDatabase")
			End If
		End Set
	End Property

#End Region

End Class
