' Declares the news database's data access: opening and closing the database, reading and writing
' settings, categories, priorities, send-to locations, stories, bulletins, image attachments and
' edit history, and searching stories and bulletins. Most calls return a Task of a result wrapper
' (ObjectResult, BooleanResult, IntegerResult or StringResult) rather than a bare value. The four
' lookup getters, GetNewStory, CanAutoAlterAudio and AudioIsInCaptureRange return their result
' directly. GetNewDbConnectionAsync hands out an open SqlConnection that the caller must dispose.
' Search results derive from PaginatedResults, which adds where the page starts and whether more
' results follow.
Option Explicit On
Option Strict On

Imports System
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore5.News.Enums
Imports GaldeLio.MyriadDatabaseCore5.News.SendTo
Imports GaldeLio.MyriadDatabaseCore5.News.Stories

Namespace News.Database

    Public Interface INewsDatabase

        Function OpenDatabaseAsync(databaseName As String, databaseConnect As String, fullOpen As Boolean, appType As NewsApplicationTypeEnum, silentMode As Boolean) As Task(Of BooleanResult)

        Sub CloseDatabase()

        Property DatabaseSettings() As NewsDatabaseSettings

        Property DatabaseDescription() As DatabaseDescription

        ''' <summary>
        ''' Returns a connection to the database which is OPEN for use, must be disposed after use.
        ''' </summary>
        ''' <returns></returns>
        Function GetNewDbConnectionAsync() As Task(Of SqlConnection)

#Region "Non Async Methods"

        ''' <summary>
        ''' These getters return their lists directly; the Read...Async methods below fetch the same
        ''' kinds of lists asynchronously.
        ''' </summary>
        Function GetBulletinCategories() As ObjectResult(Of List(Of Category))

        Function GetStoryCategories() As ObjectResult(Of List(Of Category))

        Function GetStoryPriorities() As ObjectResult(Of List(Of Category))

        Function GetSendToLocations() As ObjectResult(Of List(Of SendToLocation))

#End Region

#Region " Data Access Methods (async)"

        ''' <summary>
        ''' The image for one send-to location comes back as raw bytes inside an ObjectResult.
        ''' </summary>
        Function ReadSendToLocationImageAsync(sendToLocationId As Integer) As Task(Of ObjectResult(Of Byte()))

        Function ReadStoryCategoriesAsync() As Task(Of ObjectResult(Of List(Of Category)))

        Function ReadBulletinCategoriesAsync() As Task(Of ObjectResult(Of List(Of Category)))

        Function ReadSendToLocationsAsync() As Task(Of ObjectResult(Of List(Of SendToLocation)))

        Function ReadStoryPrioritiesAsync() As Task(Of ObjectResult(Of List(Of Category)))

        Function ReadDestinationsAsync() As Task(Of ObjectResult(Of List(Of Category)))

#End Region

#Region "Database Settings"

        Function GetDatabaseSettingsAsync() As Task(Of ObjectResult(Of NewsDatabaseSettings))

        Function ReadDatabaseSettingsAsync() As Task(Of ObjectResult(Of NewsDatabaseSettings))

        Function WriteDatabaseSettingsAsync(settings As NewsDatabaseSettings) As Task(Of BooleanResult)

        ''' <summary>
        ''' Each write takes the whole list of categories or priorities at once.
        ''' </summary>
        Function WriteStoryCategoriesAsync(categories As List(Of Category)) As Task(Of BooleanResult)

        Function WriteBulletinCategoriesAsync(categories As List(Of Category)) As Task(Of BooleanResult)

        Function WriteStoryPrioritiesAsync(priorities As List(Of Category)) As Task(Of BooleanResult)

        ''' <summary>
        ''' Returns a list of strings for one story; read, add and delete each address a single
        ''' attachment by story reference plus filename.
        ''' </summary>
        Function ReadStoryImageAttachmentInfosAsync(storyReference As Integer) As Task(Of ObjectResult(Of List(Of String)))

        Function ReadStoryImageAttachmentAsync(storyReference As Integer, filename As String) As Task(Of ObjectResult(Of Byte()))

        ''' <summary>
        ''' Adding answers with a StringResult, where the delete call uses a BooleanResult.
        ''' </summary>
        Function AddStoryImageAttachmentAsync(storyReference As Integer, filename As String, data As Byte()) As Task(Of StringResult)

        Function DeleteStoryImageAttachmentAsync(storyReference As Integer, filename As String) As Task(Of BooleanResult)

#End Region

#Region "Edit History"

        Function ReadStoryEditHistoryAsync(storyReference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem)))

        Function ReadBulletinEditHistoryAsync(reference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem)))

#End Region

        Function GetCategoryIcons() As Task(Of ObjectResult(Of Dictionary(Of String, Byte())))

        ''' <summary>
        ''' Each in-use check takes the numeric id of a category or priority and answers through a
        ''' BooleanResult.
        ''' </summary>
        Function IsNewsCategoryInUseAsync(category As Integer) As Task(Of BooleanResult)

        Function IsNewsPriorityInUseAsync(priority As Integer) As Task(Of BooleanResult)

        Function IsBulletinCategoryInUseAsync(category As Integer) As Task(Of BooleanResult)

#Region "Search News Stories"

        Function SearchStoriesAsync(params As SearchStoriesParams) As Task(Of SearchNewsStoriesResults)

        Function SearchNewsStoriesEditHistoryAsync(params As SearchNewsEditHistoryParams) As Task(Of ObjectResult(Of List(Of EditHistoryItem)))

        Function ReadStoryAsync(reference As Integer) As Task(Of ObjectResult(Of Story))

        Function ReadNewsLocationNames() As Task(Of ObjectResult(Of List(Of String)))

        ''' <summary>
        ''' updateMediaItems is passed along with the story, and the outcome comes back as an
        ''' IntegerResult.
        ''' </summary>
        Function WriteStoryAsync(story As Story, updateMediaItems As Boolean) As Task(Of IntegerResult)
        Function DeleteStoryAsync(reference As Integer) As Task(Of BooleanResult)

        Function ArchiveStoryAsync(reference As Integer) As Task(Of BooleanResult)

        Function GetNewStory() As ObjectResult(Of Story)

        Function PublishNewsStoryToSendToAsync(storyReference As Integer, sendToLocationId As Integer, params As SendToParams) As Task(Of BooleanResult)

#Region "Search Async Base Results"

        ''' <summary>
        ''' Base for paged search results: the list itself sits in ObjectResult, while
        ''' ResultsStartOffset records where this page begins and MoreResultsAvailable says whether
        ''' a further page exists.
        ''' </summary>
        Class PaginatedResults(Of TList)
            Inherits ObjectResult(Of TList)

            Public Property ResultsStartOffset As Integer
            Public Property MoreResultsAvailable As Boolean

            Public Sub New()

            End Sub

            ''' <summary>
            ''' Passes the list and the failure message straight to ObjectResult.
            ''' </summary>
            Public Sub New(result As TList, failMessage As String)
                MyBase.New(result, failMessage)
            End Sub

            ''' <summary>
            ''' Builds the result from an exception through ObjectResult.
            ''' </summary>
            Public Sub New(ex As Exception)
                MyBase.New(ex)
            End Sub

        End Class

#Region "Search Async Results"

        ''' <summary>
        ''' Story search page; it offers only the parameterless and list-with-message constructors.
        ''' </summary>
        Class SearchNewsStoriesResults
            Inherits PaginatedResults(Of List(Of StoryInfo))

            Public Sub New()

            End Sub

            Public Sub New(result As List(Of StoryInfo), failMessage As String)
                MyBase.New(result, failMessage)
            End Sub

        End Class

#End Region

#End Region

#End Region

#Region "Bulletins"

        ''' <summary>
        ''' Bulletin searches take the same SearchStoriesParams as story searches but return a page
        ''' of BulletinInfo.
        ''' </summary>
        Function SearchNewsBulletinsAsync(params As SearchStoriesParams) As Task(Of SearchNewsBulletinsResults)

        Function ReadBulletinAsync(reference As Integer) As Task(Of ObjectResult(Of Bulletin))

        Function WriteBulletinAsync(bulletin As Bulletin) As Task(Of IntegerResult)

        Function DeleteBulletinAsync(reference As Integer) As Task(Of BooleanResult)

#End Region

#Region "Search Async Results"

        ''' <summary>
        ''' Bulletin search page; besides the two story-page constructors it also accepts an
        ''' exception.
        ''' </summary>
        Class SearchNewsBulletinsResults
            Inherits PaginatedResults(Of List(Of BulletinInfo))

            Public Sub New()

            End Sub

            Public Sub New(result As List(Of BulletinInfo), failMessage As String)
                MyBase.New(result, failMessage)
            End Sub

            Public Sub New(ex As Exception)
                MyBase.New(ex)
            End Sub

        End Class

#End Region

        ''' <summary>
        ''' An edit history entry is identified by item type and reference, with its time given in
        ''' UTC.
        ''' </summary>
        Function AddToEditHistoryAsync(itemType As NewsItemTypeEnum, reference As Integer, historyDateUtc As Date, notes As String) As Task(Of BooleanResult)

        Function SetLastItemFiledAsync(itemType As NewsItemTypeEnum, itemDate As Date) As Task(Of BooleanResult)

        ''' <summary>
        ''' Both audio checks run synchronously and answer for one media ID through a BooleanResult.
        ''' </summary>
        Function CanAutoAlterAudio(mediaId As Integer) As BooleanResult

        Function AudioIsInCaptureRange(mediaId As Integer) As BooleanResult

    End Interface

End Namespace
