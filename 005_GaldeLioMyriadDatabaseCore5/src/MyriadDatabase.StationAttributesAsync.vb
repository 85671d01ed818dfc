' Reads station and attribute data for the Myriad database from SQL Server, as async methods on
' the MyriadDatabase partial class. ReadFeatureEnabledStationsAsync loads the stations of one type
' and keeps those whose enabler code reports the requested features. ReadStationAttributesAsync
' builds a query whose filters depend on which arguments are -1. ReadActiveStationAttributesAsync
' lists only the attribute combinations that media actually use for one station. Both attribute
' readers first map a positive station id through GetStationAttributesId. Errors are reported
' through ___BRDebug and turned into a Nothing result instead of being thrown.
#Region "Option Statements"

Option Explicit On
Option Infer Off
Option Strict On

#End Region

#Region "Imports"

Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.ComponentModel
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadMediaEngineCore5.MediaItemInfo
Imports System.Windows.Media
Imports System.Net.Mail
Imports System.Net.Mime
Imports MyriadObjectModel5.MiscX
Imports System.Windows
Imports System.Windows.Threading
Imports System.Collections.Concurrent
Imports System.Management
Imports GaldeLio.Licensing5

Imports System.IO.Compression
Imports GaldeLio.SmoothStream5

Imports BraleRia.Log
Imports MailKit.Net.Smtp
Imports MimeKit

Imports CsvHelper
Imports GaldeLio.MyriadMediaEngineCore5.MediaAudioEventItemInfo
Imports GaldeLio.MyriadDatabaseCore5.Stations


Imports hw = GaldeLio.HardwareServiceCore5.HWEngineCoreDirect

Imports HtmlAgilityPack
Imports System.Threading.Tasks
Imports GaldeLio.MyriadDatabaseCore5.Scheduling

Imports LinqToTwitter
Imports LinqToTwitter.OAuth


#End Region

Partial Public Class MyriadDatabase
	Inherits MyriadDatabaseBase

#Region "Constructors"


#End Region


#Region "Public Methods"

	''' <summary>
	''' reads the station information where the <see cref="StationEnablerCodeInfo.HasFeatureEnabled(GaldeLio.MyriadDatabaseCore5.Stations.EnablerCodeFeaturesFlags)">features</see> are enabled
	''' </summary>
	''' <param name="features"></param>
	''' <param name="silentMode"></param>
	''' <returns></returns>
	Async Function ReadFeatureEnabledStationsAsync(stationType As StationInfo.StationTypeEnum, features As EnablerCodeFeaturesFlags, silentMode As Boolean) As Task(Of List(Of StationInfo))
		___BRDebug.EnterMethod2(DebugMode.Normal)
		Try
			' Nothing from the station read is passed on as a failure, while an empty station list
			' gives a new empty list, so callers can tell the two apart.
			Dim stationInfos As List(Of StationInfo) = Await ReadStationInfosAsync(stationType, True, silentMode)
			If stationInfos Is Nothing Then Return Nothing
			If stationInfos.Count = 0 Then Return New List(Of StationInfo)
			Dim matchingStations As List(Of StationInfo) = New List(Of StationInfo)
			For Each station As StationInfo In stationInfos
				' The enabler code is read with a separate awaited database call for each station,
				' one after another, so the time taken grows with the number of stations. A
				' station whose enabler code comes back as Nothing is left out.
				Dim info As StationEnablerCodeInfo = Await ReadStationEnablerCodeAsync(station.StationId, False, False, silentMode)
				If info IsNot Nothing Then
					If info.HasFeatureEnabled(features) Then
						matchingStations.Add(station)
					End If
				End If
			Next
			___BRDebug.Append($"returning {matchingStations.Count} matching stations")
			Return matchingStations
		Catch ex As Exception
			' An exception at any point throws away the matches collected so far and returns
			' Nothing.
			___BRDebug.ReportError("reading the station informmations and enabler codes from the database", ex, silentMode)
			Return Nothing
		Finally
			___BRDebug.ExitMethod(DebugMode.Normal)
		End Try
	End Function


	''' <summary>
	''' reads the <see cref="StationAttribute">station attributes</see> from the database, optionally filtered by station, item type and attribute type
	''' </summary>
	''' <param name="stationId">defaults to -1 to read information for "All stations"</param>
	''' <param name="itemType">defaults to -1 to read information for "All Item Types"</param>
	''' <param name="attributeType">defaults to -1 to read information for "All Attribute Types"</param>
	''' <returns>the list or NULL if something went wrong</returns>
	Public Overrides Async Function ReadStationAttributesAsync(Optional stationId As Integer = -1, Optional itemType As MediaItemTypes = CType(-1, MediaItemTypes), Optional attributeType As AttributeTypeInfo.AttributesTypeEnum = CType(-1, AttributeTypeInfo.AttributesTypeEnum), Optional silentMode As Boolean = False) As Task(Of List(Of StationAttribute))
		' Only positive ids are mapped, so -1 ("all stations") and 0 pass through unchanged. A
		' mapped id below zero returns Nothing before any connection is opened.
		If stationId > 0 Then
			stationId = GetStationAttributesId(stationId)
			If stationId < 0 Then
				Return Nothing
			End If
		End If
		Try
			'open the connection
			Using connection As SqlConnection = GetNewDbConnection(False)
				Try
					Dim records As New List(Of StationAttribute)
					'create the string builder
					Dim sql As New StringBuilder("SELECT * FROM StationAttributes WHERE StationId>=0 AND AttributeNumber>0 ")
					' Each filter clause is appended under the same -1 test as its parameter
					' below, so the two blocks must be changed together.
					If stationId <> -1 Then
						sql.Append(" AND StationId=@stationId")
					End If
					If itemType <> -1 Then
						sql.Append(" AND ItemType=@itemType")
					End If
					If attributeType <> -1 Then
						sql.Append(" AND AttributeType=@attributeType")
					End If
					sql.Append(" ORDER BY AttributeType ASC, AttributeNumber ASC")

					'create a SQL Command  
					Using command As SqlCommand = New SqlCommand(sql.ToString, connection)
						If stationId <> -1 Then command.Parameters.AddWithValue("@stationid", stationId)
						If itemType <> -1 Then command.Parameters.AddWithValue("@itemType", itemType)
						If attributeType <> -1 Then command.Parameters.AddWithValue("@attributeType", attributeType)
						' This inner handler covers only execution and reading, so a failure part
						' way through still returns the rows read before it.
						Try
							Using reader As SqlDataReader = Await command.ExecuteReaderAsync
								Do While reader.Read
									Dim record As New StationAttribute With {
										.StationId = SafeItem(reader, "StationId", 0),
										.ItemType = SafeItem(reader, "ItemType", MediaItemTypes.Message),
										.AttributeType = SafeItem(reader, "AttributeType", AttributeTypeInfo.AttributesTypeEnum.Legacy),
										.AttributeNumber = SafeItem(reader, "AttributeNumber", 0),
										.Description = SafeItem(reader, "Description", ""),
										.AliasesAsString = SafeItem(reader, "Aliases", "")
										}
									'get the back color
									Dim backColor As String = SafeItem(reader, "BackColor", "")
									' Any non-empty string passes. A value that ColorConverter
									' cannot parse is ignored and leaves BackColor at its default.
									If backColor > "" Then
										Try
											record.BackColor = CType(ColorConverter.ConvertFromString(backColor), System.Windows.Media.Color)
										Catch ex As Exception
										End Try
									End If
									'add record to the list
									records.Add(record)
								Loop
							End Using
						Catch ex As Exception
							___BRDebug.ReportError("reading the Station Attributes from the database", ex, silentMode)
						End Try
					End Using
					' Reached after a reader error too, so the list may be partial rather than
					' Nothing.
					Return records
				Catch ex As Exception
					___BRDebug.ReportError("creating a SQL Command to read the Station Attributes from the database", ex, silentMode)
					Return Nothing
				End Try
			End Using
		Catch ex As Exception
			___BRDebug.ReportError("opening a connection to the database to read the Station Attributes ", ex, silentMode)
			Return Nothing
		End Try
	End Function


	''' <summary>
	''' Returns the distinct item type, attribute type and attribute number combinations in use for
	''' one station, or Nothing on failure.
	''' </summary>
	Public Overrides Async Function ReadActiveStationAttributesAsync(stationId As Integer, silentMode As Boolean) As Task(Of List(Of AttributeType))
		___BRDebug.EnterMethod2(DebugMode.Normal)
		' The early return is outside the Try, so it must call ExitMethod itself to keep the debug
		' enter and exit calls paired.
		If stationId > 0 Then
			stationId = GetStationAttributesId(stationId)
			If stationId < 0 Then
				___BRDebug.ExitMethod(DebugMode.Normal)
				Return Nothing
			End If
		End If
		' The join on StationAttributes keeps only values that are both assigned to media and
		' defined for the same station, item type, attribute type and number. DISTINCT turns many
		' media sharing one combination into one row. The WHERE uses equality, so -1 matches
		' StationId -1 instead of meaning all stations.
		Dim sql As String = "SELECT DISTINCT Media.ItemType, MediaAttributes.AttributeType, MediaAttributes.AttributeNumber
FROM            MediaAttributes INNER JOIN
                         Media ON MediaAttributes.MediaId = Media.MediaId INNER JOIN
                         StationAttributes ON MediaAttributes.StationId = StationAttributes.StationId AND Media.ItemType = StationAttributes.ItemType AND MediaAttributes.AttributeType = StationAttributes.AttributeType AND MediaAttributes.AttributeNumber = StationAttributes.AttributeNumber
WHERE        (MediaAttributes.StationId = @stationId) 
ORDER BY Media.ItemType, MediaAttributes.AttributeType,MediaAttributes.AttributeNumber"
		Try
			Dim items As New List(Of AttributeType)
			'open the connection
			Using connection As SqlConnection = Await GetNewDbConnectionAsync(False)
				Using command As SqlCommand = New SqlCommand(sql, connection)
					command.Parameters.AddWithValue("@stationId", stationId)
					Using reader As SqlDataReader = Await command.ExecuteReaderAsync
						Do While Await reader.ReadAsync
							Dim anItem As New AttributeType With
						   {
							  .ItemType = SafeItem(reader, "ItemType", MediaItemTypes.Message),
							  .AttributeType = SafeItem(reader, "AttributeType", AttributeTypeInfo.AttributesTypeEnum.StationGenre),
							  .AttributeNumber = SafeItem(reader, "AttributeNumber", 0)
							   }
							items.Add(anItem)
						Loop
					End Using
				End Using
			End Using
			___BRDebug.Append($"Returning {items.Count} items")
			Return items
		Catch ex As Exception
			' Unlike ReadStationAttributesAsync, any failure here, including one part way through
			' reading, discards the rows already read and returns Nothing.
			___BRDebug.ReportError("reading the list of Station Attributes that are in use", ex, silentMode)
			Return Nothing
		Finally
			___BRDebug.ExitMethod(DebugMode.Normal)
		End Try
	End Function


#End Region


End Class 'MyriadDatabase

#Region "Database Fields"

#End Region
