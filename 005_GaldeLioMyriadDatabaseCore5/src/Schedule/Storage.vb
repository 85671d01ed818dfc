' Keeps per-station counts of media items by item type and category, split into schedulable and
' non-schedulable figures with average lengths, and reads clock names from the SQL database.
' Assigning the MyriadDatabase property loads the counts for attributes station 0.
' ReadStationsItemCounts fills other entries, and the four getters and GetNewClock only read what
' it has stored. Counts live in a shared dictionary of lists, and each list is locked both while
' it is replaced and while it is searched. GetNewClock turns the counts into category weightings
' for a new clock. The clock-name readers open their own connection per call and report their
' failures through ___BRDebug instead of throwing.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text
Imports GaldeLio.MyriadMediaEngineCore5
Imports DevComponents.WPF.Controls

Namespace Schedule
    Partial Public Class Storage
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' INotifyPropertyChanged support routine
        ''' </summary>
        ''' <param name="propName"></param>
        ''' <remarks></remarks>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            ' Raised with this instance as sender; in this class the MyriadDatabase setter calls
            ' it, after the counts have been reloaded.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
        ''' <summary>
        ''' Default consctuctor. 
        ''' </summary>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Overload used for debugging
        ''' </summary>
        ''' <param name="database"></param>
        ''' <remarks></remarks>
        Public Sub New(database As MyriadDatabase)
            MyBase.New()
            ' Goes through the property setter, so constructing with a database also reads the
            ' counts for attributes station 0 and raises PropertyChanged.
            Me.MyriadDatabase = database
        End Sub
        Private _MyriadDatabase As MyriadDatabase
        Public property MyriadDatabase As MyriadDatabase
            Get
                Return _MyriadDatabase
            End Get
            Set( value As MyriadDatabase)
                ' Reloads only when the database changes. While no database has been set, even
                ' assigning Nothing passes this test; the read then returns False and leaves entry
                ' 0 empty.
                If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                    _MyriadDatabase = value
                    ' Loads station attributes id 0 in silent mode; counts for any other id need
                    ' their own ReadStationsItemCounts call.
                    ReadStationsItemCounts(0,TRUE)
                    NotifyPropertyChanged("MyriadDatabase")
                End IF
            End Set
        End Property
        Public Const DECK_ITEM_SPACING As Integer = 30 'spacing between Deck Items in pixels
        ''' <summary>
        ''' The number of items in Myriad for each category for each station. (Media, RDS Messages etc)
        ''' </summary>
        Public ReadOnly AllStationsItemCountPerCategory As New Dictionary(of Integer,List(Of ItemCountStructure))


        ''' <summary>
        ''' Return the number of items of a particular category, for a given MediaItemType
        ''' ReadStationitemCounts must have been called 
        ''' </summary>
        ''' <param name="stationId"></param>
        ''' <param name="itemType"></param>
        ''' <param name="categoryNumber"></param>
        ''' <returns></returns>
        Public Function GetItemCountInCategory(stationId as integer,itemType As MediaItemTypes,categoryNumber as integer) as INteger
            Dim countRecord As List(Of ItemCountStructure) = Nothing
            ' The key is a station attributes id, the same key ReadStationsItemCounts writes;
            ' GetNewClock maps a station id to it with GetStationAttributesId.
            If not AllStationsItemCountPerCategory.TryGetValue(stationid,countRecord) Then
                'should never happen - we should always have counts per category
                Return 0
            End If
            ' Locked because ReadStationsItemCounts clears and refills this same list; a missing
            ' type/category pair yields 0 from FirstOrDefault.
            SyncLock countRecord
                Return countRecord.Where(Function(c) c.ItemType = itemType AndAlso  c.ItemCategory=categoryNumber  ).Select(function(c) c.GetAllItemsCount()).FirstOrDefault()
            End SyncLock
        End Function
        Public Function GetItemCountInfoForCategory(stationId as integer,itemType As MediaItemTypes,categoryNumber as integer) as ItemCountStructure
            Dim countRecord As List(Of ItemCountStructure) = Nothing
            If not AllStationsItemCountPerCategory.TryGetValue(stationid,countRecord) Then
                'should never happen - we should always have counts per category
                Return Nothing
            End If
            SyncLock countRecord
                ' Returns the matching record itself, so callers get every figure at once;
                ' FirstOrDefault gives the default value when the pair is absent.
                Return countRecord.Where(Function(c) c.ItemType = itemType AndAlso  c.ItemCategory=categoryNumber  ).Select(function(c) c).FirstOrDefault()
            End SyncLock
        End Function
        Public Function GetSchedulableItemCountInCategory(stationId as integer,itemType As MediaItemTypes,categoryNumber as integer) as INteger
            Dim countRecord As List(Of ItemCountStructure) = Nothing
            If not AllStationsItemCountPerCategory.TryGetValue(stationid,countRecord) Then
                'should never happen - we should always have counts per category
                Return 0
            End If
            SyncLock countRecord
                ' Counts only media whose scheduling flag was not set, the figure that the
                ' NotSchedulable split in ReadStationsItemCounts stores separately.
                Return countRecord.Where(Function(c) c.ItemType = itemType AndAlso  c.ItemCategory=categoryNumber  ).Select(function(c) c.SchedulableItemCount).FirstOrDefault()
            End SyncLock
        End Function
        Public Function GetSchedulableAverageLengthInCategory(stationId as integer,itemType As MediaItemTypes,categoryNumber as integer) as TimeSpan
            Dim countRecord As List(Of ItemCountStructure) = Nothing
            If not AllStationsItemCountPerCategory.TryGetValue(stationid,countRecord) Then
                'should never happen - we should always have counts per category
                Return TimeSpan.Zero
            End If
            SyncLock countRecord
                ' An absent pair gives the default TimeSpan, which is zero, the same as the early
                ' return above.
                Return countRecord.Where(Function(c) c.ItemType = itemType AndAlso c.ItemCategory = categoryNumber).Select(function(c) c.SchedulableAverageLength).FirstOrDefault()
            End SyncLock
        End Function
        ''' <summary>
        ''' Must be called to update item counts from the Media Table etc.
        ''' Do once at startup.
        ''' </summary>
        ''' <param name="silentMode"></param>
        ''' <param name="attributesStationId"></param>
        ''' <returns></returns>
        Public Function ReadStationsItemCounts(attributesStationId as integer,silentMode as boolean) as boolean
            ' sharedRecord is the list held in the dictionary. It is created empty on first use so
            ' that every later caller and the Finally block lock and refill the same object.
            Dim sharedRecord As List(Of ItemCountStructure) 
            SyncLock AllStationsItemCountPerCategory
                If Not AllStationsItemCountPerCategory.ContainsKey(attributesStationId) Then
                    AllStationsItemCountPerCategory.Add(attributesStationId,NEW List(Of ItemCountStructure))
                End If
                sharedRecord = AllStationsItemCountPerCategory(attributesStationId)
            End SyncLock
            ' The counts are built in a new list and copied into the entry's list at the end,
            ' under that list's lock, which the getters take too, so they never see it half built.
            Dim countRecord As New List(Of ItemCountStructure)
            ' The outer Try exists for its Finally, so the shared list is replaced on every exit,
            ' including both False returns and the True return.
            Try
            ' Without a database the entry is left empty, the getters therefore return zero
            ' values, and this returns False.
            If _MyriadDatabase Is Nothing Then Return False
            Try
                Using ocnn as SqlConnection=_MyriadDatabase.GetNewDbConnection(FALSE)
                    ' Every station attribute read here gets a zero-count entry first, so
                    ' categories with no media still appear and GetNewClock can give them a
                    ' weighting.
                    Dim StationAttributes as List(Of StationAttribute)=_MyriadDatabase.ReadStationAttributes(attributesStationId,CType(-1,MediaItemTypes),AttributeTypeInfo.attributesTypeEnum.station,silentMode)
                    'We initialise the array with all categories having been allocated an entry, even if not present in the media table.
                    For Each stationAttribute as StationAttribute in StationAttributes.OrderBy(Function(i) i.ItemType).ThenBy(Function(i) i.AttributeType).ThenBy(Function(i) i.AttributeNumber)
                        CountRecord.Add(New ItemCountStructure with {.itemType=stationAttribute.itemtype,.itemCategory=stationAttribute.attributeNumber,.AttributeInfo=stationAttribute})
                    Next
                    ' Groups media by item type and attribute number, plus a flag that is 1 when
                    ' the station's scheduling row has NumericValue 1 and 0 otherwise (also when
                    ' no such row exists), so one category can return two rows. For example, 40
                    ' audio items in category 3, 10 of them flagged, give (count 30, flag 0) and
                    ' (count 10, flag 1). Length is ExtroStart minus MediaStart, or ExtroStart
                    ' alone when MediaStart is null.
                    Dim sql as STring = "SELECT Media.ItemType, MediaAttributes.AttributeNumber, 
COUNT(Media.MediaId) AS Count,
AVG( IIF(Media.MediaStart is null, Media.ExtroStart,Media.extrostart-Media.MediaStart)) as AverageLength
,IIF(MediaScheduling.NumericValue=1,1,0) as NotSchedulable

FROM Media 
    LEFT OUTER JOIN MediaAttributes ON Media.MediaId = MediaAttributes.MediaId AND ((MediaAttributes.StationId=@StationId))
	LEFT OUTER JOIN MediaScheduling ON Media.MediaId = MediaScheduling.MediaId AND ((MediaScheduling.StationId=@StationId) AND (MediaScheduling.SchedulingItemType = 1))
GROUP BY Media.ItemType, MediaAttributes.AttributeType, MediaAttributes.AttributeNumber,IIF(MediaScheduling.NumericValue=1,1,0)
HAVING        (MediaAttributes.AttributeType = 1)
order by ItemType,AttributeNumber"
                    Try
                        'select ALL Weighting Records,and then the number of tracks with the corresponding weighting record
                        'Note that we cant use the counts array here, as the query groups by attribute number
                        Using ocmd As New SqlCommand(sql, OCnn)
                            With oCMD.Parameters
                                .AddWithValue ("@Stationid", attributesStationId )
                            End With
                           ' The reader comes from DatabaseFn.ExecuteReaderRetry rather than a
                           ' plain ExecuteReader call.
                           Using ordr AS sqldatareader=DatabaseFn.ExecuteReaderRetry(oCmd, 5, 250)
                               'For each item of the radius in the database
                               Dim sarReadType As new ItemCountStructure
                                Do While ordr.Read 
                                    sarReadType=new ItemCountStructure with {.ItemType = DatabaseFn.SafeItem(ordr, "ItemType", CType(-1,MediaItemTypes)) _
                                                                             ,.ItemCategory = DatabaseFn.SafeItem(ordr, "AttributeNumber", 0)}
                                   If sarReadType.ItemCategory>0 Then
                                       'ignore 0, as it cant be used for a filter
                                       Select Case sarReadType.ItemType
                                           
                                           ' Only these four item types are counted; rows of any
                                           ' other type are read and dropped.
                                           Case MediaItemTypes.adAudio,  MediaItemTypes.NetworkItem, MediaItemTypes.LiveAssist , mediaItemTypes.NewsMedia
                                               Dim CountIndex As Integer= countRecord.FindIndex(Function(x) x.ItemType = SarReadType.ItemType AndAlso x.ItemCategory=sarReadType.ItemCategory)
                                               ' A category found in the media but not among the
                                               ' station attributes gets an entry now. Its
                                               ' AttributeInfo is Nothing when no matching
                                               ' attribute exists, and GetNewClock skips such
                                               ' entries.
                                               If CountIndex<0 Then
                                                   'allocate the entry for this 
                                                   Dim countAttribute as StationAttribute=StationAttributes.FirstOrDefault(function(x) x.itemtype=sarReadType.itemtype AndAlso x.attributetype=Attributetypeinfo.AttributesTypeEnum.station AND x.attributeNumber=sarReadType.ItemCategory)
                                                   countRecord.add(new ItemCountStructure with {.ItemType = sarReadType.ItemType, .ItemCategory = sarReadType.ItemCategory,.AttributeInfo = countAttribute})
                                                   countIndex=countRecord.Count-1
                                               End If
                                               Dim readRec as ITemCountStructure = countRecord(CountIndex)
                               
                                               Dim itemCOunt As INteger = DatabaseFn.SafeITem(ordr, "Count", 0)
                                               ' AverageLength is read as a number of seconds and
                                               ' converted, with 0.0 as the fallback given to
                                               ' SafeItem.
                                               Dim averageLength As TimeSpan = TimeSpan.FromSeconds(DatabaseFn.SafeItem(ordr, "AverageLength", 0.0))
                                               Dim notSchedulable As Integer = DatabaseFn.SafeItem(ordr, "NotSchedulable", 0)
                                                   ' The flag picks which pair of figures this row
                                                   ' fills, so the two rows for one category land in
                                                   ' different fields instead of overwriting each
                                                   ' other.
                                                   If NotSchedulable<>0 Then
                                                   'count separated into separate figures for schedulable and non-schedulable media items
                                                       ReadRec.NonSchedulableAverageLength       = averageLength
                                                   ReadRec.NonSchedulableItemCount     = itemCOunt
                                               Else
                                                   ReadRec.SchedulableAverageLength       = averageLength
                                                   ReadRec.SchedulableItemCount     = itemCOunt
                                               End IF
                                               readRec=Nothing
                                        End Select
                                    End if
                                Loop
                            End Using
                           
                        End Using
                    Catch ex As Exception
                        'Not a big deal. The array will have all zeroes. Thi swill cause problems if not handled in the calling program
                        ___brDebug.ReportError("reading basic database mediaItem counts", ex, silentMode)
                    End Try
                End Using
                ' Reached even when the count query failed, because that error is only reported;
                ' True means the attributes were read, not that counts were filled.
                Return True
            Catch ex As Exception
                ___BRDebug.ReportError("opening a connection to the database to reads the Station Attributes", ex, silentMode)
                ' False here covers a failure to open the connection or to read the station
                ' attributes; any entries added before the failure are still copied in by the
                ' Finally block.
                Return False
            End Try
            Finally
                SyncLock sharedRecord
                    sharedRecord.Clear()
                    sharedRecord.AddRange(countRecord)
                End SyncLock
            End Try
        End Function
        ''' <summary>
        ''' Return the attribute type enums used by the Schedule form. 
        ''' </summary>
        ''' <param name="schedulePlusEnabled"></param>
        ''' <param name="includeTags"></param>
        ''' <returns></returns>
        Public Shared Function GetAvailableAttributeTypes(schedulePlusEnabled as Boolean,includeTags as Boolean) as List(Of AttributeTypeInfo.AttributesTypeEnum)
            ' Without schedulePlusEnabled only Station is offered; with it, Station, Category,
            ' Playlist and ComplexScheduler, in that order.
            Dim retVal As List(Of AttributeTypeInfo.AttributesTypeEnum) = If(schedulePlusEnabled, 
                                      {AttributeTypeInfo.AttributesTypeEnum.Station,AttributeTypeInfo.AttributesTypeEnum.Category, AttributeTypeInfo.AttributesTypeEnum.Playlist, AttributeTypeInfo.AttributesTypeEnum.ComplexScheduler}.ToList,
                                      {AttributeTypeInfo.AttributesTypeEnum.Station}.ToList)
            if includeTags Then
                ' Tag is appended last, after either list.
                retVal.add(AttributeTypeInfo.AttributesTypeEnum.tag)
            End if
            Return retVal
        End Function
        Public Function GetNewClock(stationId As integer) As Clock
            Dim retVal As New Clock(stationId)
            'make auto hook  enabling default to match the station's settings
            Dim stationSettings As StationSettings = _MyriadDatabase.GetStationSettings(stationId, True)
            If StationSettings IsNot Nothing Then
                retVal.Settings.StartAutoHook = StationSettings.AutoHooks.Defaults.Clone
            End If
            'Add all weighting for anything in the Media table that has something scheduled in it
            Dim stationAttributesID as integer= _MyriadDatabase.GetStationAttributesId(stationId)
            Dim countRecords As List(Of ItemCountStructure) = Nothing
            If Not AllStationsItemCountPerCategory.TryGetValue(stationAttributesID, countRecords) Then
                ' With no loaded counts the clock built above is dropped and the caller gets
                ' Nothing, not a clock without weightings.
                Return Nothing
            End If
            ' Weightings are added only when at least one category has items; otherwise the clock
            ' keeps the weightings its settings already had.
            if countRecords.Where(function(t) t.GetAllItemsCount()>0).Any Then
                For Each countRecord as itemCountStructure In countRecords
                    
                    ' Skips category 0 and categories without a station attribute record, such as
                    ' those added in ReadStationsItemCounts from media rows with no matching
                    ' attribute.
                    If countRecord.ItemCategory <> 0 AndAlso CountRecord.AttributeInfo IsNot Nothing Then
                        'add pairs only for exiting media items. Ignore category zero-it isnt used.
                        Dim weighting As AttributeWeighting = retVal.Settings.CategoryWeightings.FirstOrDefault(Function(t) t.ItemType = countRecord.itemType AndAlso t.ItemCategory = countRecord.ItemCategory)
                        if weighting is Nothing Then
                            weighting = New AttributeWeighting(countRecord.ItemType, CountRecord.itemCategory, countRecord.SchedulableAverageLength)
                        End IF

                        with weighting
                            .AttributeInfo=countRecord.attributeInfo
                            .ItemCount=countRecord.SchedulableItemCount
                            ' Categories with schedulable items start at half the maximum and
                            ' empty ones at 0. CInt rounds halves to even, so a maximum of 5 gives
                            ' 2 and a maximum of 7 gives 4.
                            .Weighting = CInt(If(CountRecord.SchedulableItemCount = 0, 0, weighting.MaxAllowedWeighting / 2))
                        End With
                        retval.Settings.CategoryWeightings.Add(weighting)
                    End If
                Next
            End IF
            Return retVal
        End Function
        
        ''' <summary>
        ''' Returns the reference IDs and Names of all clocks
        ''' </summary>
        ''' <param name="stationId"></param>
        ''' <param name="silentMode"></param>
        ''' <returns></returns>
        Public Function ReadClockNames(stationId as INteger,silentMode as boolean) As List(Of Tuple(of INteger,String))
            ' The nested Try blocks set the result: a failed connection or command returns
            ' Nothing, while a failure during reading is only reported and the rows gathered so
            ' far are returned, possibly an empty list.
            Try
                Using oCnn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                    Try
                        Dim RetVal As New List(Of Tuple(Of INteger, String))
                        

                        Dim sql As New StringBuilder("SELECT ClockReference,ClockName FROM Clocks WHERE ClockReference>0 ")
                        ' -1 means all stations: the filter is left out and results stay ordered
                        ' by station, then by name.
                        If stationId <> -1 Then
                            sql.Append(" AND StationId=@stationId")
                        End If
                        sql.append(" ORDER BY StationId,ClockName")
                        Using ocmd As New SqlCommand(sql.ToString, ocnn)
                            If stationId <> -1 Then
                                ' Added under the same condition as the filter text, so the SQL
                                ' and its parameters stay in step.
                                oCmd.Parameters.AddWithValue("@stationid", stationId)
                            End If
                            Try
                                Using ordr As SqlDataReader = oCmd.ExecuteReader()
                                    Do While ordr.Read
                                        Dim clockReference As Integer = DatabaseFn.SafeItem(ordr, "clockReference", 0)
                                        Dim clockName As String = DatabaseFn.SafeItem(ordr, "ClockName", "")
                                        ' A row is kept only when both the reference test, which
                                        ' repeats the SQL filter, and the name test pass.
                                        If clockReference > 0 And clockName > "" Then
                                            Retval.Add(New Tuple(Of Integer, String)(clockReference, ClockName))
                                        End If
                                    Loop
                                End Using
                            Catch ex As Exception
                                ___BRDebug.ReportError("reading the Clock Names from the database", ex, silentMode)
                            End Try
                        End Using
                        Return Retval
                    Catch ex As Exception
                        ___BRDebug.ReportError("creating a SQL Command to read the Clock Names from the database", ex, silentMode)
                        Return Nothing
                    End Try
                End Using
            Catch ex As Exception
                ___BRDebug.ReportError("opening a connection to the database to read the Clock Names", ex, silentMode)
                Return Nothing
            End Try
            
        End Function
        ''' <summary>
        ''' Returns the Name of the specified Clock
        ''' </summary>
        ''' <param name="clockReference"></param>
        ''' <param name="silentMode"></param>
        ''' <returns></returns>
        Public Function ReadClockName(clockReference as INteger,silentMode as boolean) As String
            Try
                Using oCnn As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                    Try
                        ' Stays Nothing when no clock has this reference or the read fails, so
                        ' Nothing alone does not tell the caller which of these happened.
                        Dim RetVal As String=Nothing
                        

                        Dim sql As New StringBuilder("SELECT ClockName FROM Clocks WHERE ClockReference=@ClockReference ")
                        Using ocmd As New SqlCommand(sql.ToString, ocnn)
                            oCmd.Parameters.AddWithValue("@ClockReference", clockReference)
                            Try
                                Using ordr As SqlDataReader = oCmd.ExecuteReader()
                                    ' Only the first row is used if several share the reference.
                                    If ordr.Read Then
                                        Retval= DatabaseFn.SafeItem(ordr, "ClockName", "")
                                       
                                    End If
                                End Using
                            Catch ex As Exception
                                ___BRDebug.ReportError("reading the Clock Name from the database", ex, silentMode)
                            End Try
                        End Using
                        Return Retval
                    Catch ex As Exception
                        ___BRDebug.ReportError("creating a SQL Command to read the Clock Name from the database", ex, silentMode)
                        Return Nothing
                    End Try
                End Using
            Catch ex As Exception
                ___BRDebug.ReportError("opening a connection to the database to read the Clock Name", ex, silentMode)
                Return Nothing
            End Try
            
        End Function
    End Class

End Namespace
