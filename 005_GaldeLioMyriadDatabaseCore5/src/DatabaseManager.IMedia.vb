Option Explicit On
Option Strict On

Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadCore5.Connections.Responses

''' <summary>
''' Media methods that face the Myriad Database.  This is the backend API/DAL
''' Methods in this interface are called by the business layer - the GUI app components.
''' </summary>
Public Interface IMedia

    ''' <summary>
    ''' Read a media item based on the media ID.
    ''' </summary>
    ''' <param name="mediaId">The globally unique Media ID.</param>
    ''' <param name="additionalInfo">Controls which info is read when 'reading' a media item, this is a bit flag so can be combined.  By default only the main properties are read, (name, categories, length etc.) but can additionally read station details (in which case the program is also read,) log entry and last scheduled date, compliance and BSI metadata, active advert schedules, play history.</param>
    ''' <param name="silentMode">If set to log any exceptions otherwise silent without logging and report the error to the user.</param>
    ''' <param name="useReadCache">If true then attempt to read from the in-memory Media Item cache.</param>
    ''' <returns>Returns the Media item or Nothing on error.</returns>
    <Obsolete("Consider using new ReadItem overload with attributesStationId parameter")>
    Function ReadItem(mediaId As Integer, Optional additionalInfo As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.None, Optional silentMode As Boolean = False, Optional useReadCache As Boolean = True) As MediaItem

    ''' <summary>
    ''' Use this overload in place of the obsolete one. Both Boolean arguments come in the
    ''' reverse order here: useReadCache comes before silentMode. Swapping them still compiles,
    ''' so check positional callers when migrating.
    ''' </summary>
    Function ReadItem(mediaId As Integer, attributesStationId As Integer, additionalInfo As MediaItem.AdditionalInfoEnum, useReadCache As Boolean, silentMode As Boolean) As MediaItem

    ''' <summary>
    ''' A call with only a media ID binds to the obsolete overload, because this overload
    ''' requires silentMode.
    ''' </summary>
    Function ReadItem(mediaId As Integer, silentMode As Boolean) As MediaItem

    ''' <summary>
    ''' Takes no AdditionalInfoEnum argument. The amount read is fixed by the implementation.
    ''' </summary>
    Function ReadEntireItem(mediaId As Integer, silentMode As Boolean) As MediaItem


    ''' <summary>
    ''' Replaced by ReadItemsRangeAsync, which adds attributesStationId and makes silentMode a
    ''' required argument.
    ''' </summary>
    <Obsolete("Consider using new ReadItemsRangeAsync with attributesStationId parameter")>
    Function ReadItemsRange(firstMediaId As Integer, lastMediaId As Integer, populateMissingSequences As Boolean, additionalInfo As MediaItem.AdditionalInfoEnum, Optional silentMode As Boolean = False) As MediaItems

    ''' <summary>
    ''' attributesStationId is required here. Pass the station whose attributes the returned
    ''' items should carry.
    ''' </summary>
    Function ReadItemsRangeAsync(firstMediaId As Integer, lastMediaId As Integer, attributesStationId As Integer, populateMissingSequences As Boolean, additionalInfo As MediaItem.AdditionalInfoEnum, silentMode As Boolean) As Task(Of MediaItems)

    ''' <summary>
    ''' This overload takes no attributesStationId. Per the remarks on the overload below, only
    ''' the MediaID values of Attributes are filled when no station is given.
    ''' </summary>
    <Obsolete("Consider using new ReadItems with attributesStationId parameter")>
    Function ReadItems(mediaIds As List(Of Integer), populateMissingItems As Boolean, additionalInfo As MediaItem.AdditionalInfoEnum, Optional silentMode As Boolean = False) As MediaItems

    ''' <summary>
    ''' Reads a list of media items based on a list of media IDs.
    ''' </summary>
    ''' <param name="mediaIds"></param>
    ''' <param name="populateMissingItems"> If set then creates MediaItems that have not been set with a MyriadItemType and a MediaID
    ''' this is the behavior of the datatables provided in myriad 2 and 3.</param>
    ''' <param name="additionalInfo">This can be used to control how much of a media item is read.  By default only the main properties are read, (name, categories, length etc.) but can additionally read station details (in which case the program is also read,) log entry and last scheduled date, compliance and BSI metadata, active advert schedules, play history.</param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks>When attributesStationId is ZERO or not set, then the resulting MediaItems will have a partially populated "Attributes" in that the MediaID values only will be populated.  If set to an ID != 0 then all attributes will be appropriate for the given Station.</remarks>
    <Obsolete("This method is obsolete, Call ReadItemsAsync instead.")>
    Function ReadItems(mediaIds As List(Of Integer), attributesStationId As Integer, populateMissingItems As Boolean, additionalInfo As MediaItem.AdditionalInfoEnum, silentMode As Boolean) As MediaItems

    ''' <summary>
    ''' Replaces both ReadItems overloads. It has no silentMode parameter, so callers must
    ''' inspect the returned ObjectResult for failure instead.
    ''' </summary>
    Function ReadItemsAsync(mediaIds As List(Of Integer), attributesStationId As Integer, populateMissingItems As Boolean, additionalInfo As MediaItem.AdditionalInfoEnum) As Task(Of ObjectResult(Of MediaItems))

    ''' <summary>
    ''' Get the item filename for a specified media ID and audio format
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="formatType"></param>
    ''' <returns></returns>
    Function GetItemFilename(mediaId As Integer, formatType As AudioFormat.FormatTypeEnum) As String

    ''' <summary>
    ''' Locate the first free MediaID for a given Item Type.
    ''' Uses the Reservations table to provide temporary reservations as per the wizard in Myriad3.
    ''' </summary>
    ''' <param name="itemType">Item Type - i.e. Record, Mix, Template</param>
    ''' <param name="isSweeper">If true the generate a sweeper ID (MediaID ending with Sweeper Suffix.)  The Item Type is used to find a range to search within.</param>
    ''' <param name="useReservationSystem">If True then check the reservations table (and create a new reservation if a free ID is found)  If this flag is false then the reservation table is not used (as probably the application counts on carefully initialized database to have a set of free number 'slots')</param>
    ''' <returns>A MediaID or Zero if an error occured.</returns>
    Function FindFirstAvailableIdByItemType(itemType As MyriadItemTypes, isSweeper As Boolean, useReservationSystem As Boolean, silentMode As Boolean) As Integer

    ''' <summary>
    ''' Read list of media IDs given an external reference.
    ''' </summary>
    ''' <param name = "externalReference"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    Function ReadMediaIdsByExternalReferenceAsync(externalReference As String, ignoreMediaId As Integer?, silentMode As Boolean) As Task(Of List(Of Integer))

    ''' <summary>
    ''' Set the race id of a media item (doesn't need to be unique)
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="externalReference"></param>
    ''' <param name="silentMode">Set to suppress errors - NOT SUPPORTED YET</param>
    ''' <returns></returns>
    Function SetItemExternalReferenceAsync(mediaId As Integer, externalReference As String, silentMode As Boolean) As Task(Of Boolean)

    ''' <summary>
    ''' Retrieve a unique External Reference for the given Media Item.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks>Follows the same parsing as VBE did in the VB6 version of Myriad</remarks>
    Function GetSuggestedUniqueExternalReferenceAsync(item As MediaItem) As Task(Of String)

    ''' <summary>
    ''' Write a complete media Item to the old DB and possibly create a corresponding Myriad4 MediaItem in the database,
    ''' uses the mediaId property if populated otherwise uses the "free ID" system to find a ID.
    ''' </summary>
    ''' <param name="mediaItem">Populated MediaItem, if the MediaID property is assigned and non zero then it is assumed that this item is already in the database and so updated.  If not then it will be inserted and the created MediaItem returned with the MediaID assigned (mediaItem.MediaItemId is updated in any case)</param>
    ''' <param name="additionalInfo">What additional information to write.</param>
    ''' <param name="flags">Additional flags that control what items are processed and what side effects are used, by default items are written to the full database with normal audit trail entries, metadata files are written, and myriad4 content is written.</param>
    ''' <returns>True if successful</returns>
    ''' <remarks>If a media item is marked as an Advert (or a related format) then this also updates the Advert database to keep in sync</remarks>
    Function WriteItem(mediaItem As MediaItem, Optional additionalInfo As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.None, Optional flags As MyriadMedia.WriteMediaItemFlags = MyriadMedia.WriteMediaItemFlags.WriteMetadataToFile) As Boolean

    ''' <summary>
    ''' Attempts to delete the given MediaID from the database.
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="progress"></param>
    ''' <returns>Will fail if items are in the log or reserved.</returns>
    Function DeleteItemAsync(mediaId As Integer, progress As ProgressClass, flags As MyriadMedia.WriteMediaItemFlags) As Task(Of Boolean)

    ''' <summary>
    ''' Returns the range of media ID's that a given media ID sits within.
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <returns></returns>
    Function ReadMediaRangeForId(mediaId As Integer) As MediaRange

    ''' <summary>
    ''' The results may be capped. SearchMediaResults.NumberOfResultsLimitedTo reports the cap,
    ''' so callers can tell when Items is not the full match set.
    ''' </summary>
    Function SearchMediaAsync(params As SearchMediaParams) As Task(Of SearchMediaResults)

#Region "Search Media Async Results"

    ''' <summary>
    ''' DataContractSerializer writes only members marked DataMember. A property added here
    ''' without that attribute is silently dropped when the result is serialised.
    ''' </summary>
    <Runtime.Serialization.DataContract>
    Class SearchMediaResults

        Private _Items As MediaItems
        <Runtime.Serialization.DataMember>
        Public Property Items As MediaItems
            Get
                Return _Items
            End Get
            Set(value As MediaItems)
                _Items = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 0, the value seen when no limit was reported.
        ''' </summary>
        Private _NumberOfResultsLimitedTo As Integer = 0
        <Runtime.Serialization.DataMember>
        Public Property NumberOfResultsLimitedTo As Integer
            Get
                Return _NumberOfResultsLimitedTo
            End Get
            Set(value As Integer)
                _NumberOfResultsLimitedTo = value
            End Set
        End Property

    End Class

#End Region

End Interface
