Imports GaldeLio.MyriadCore5.Connections.Responses

Namespace LocalSync
''' <summary>
''' Represents a local sync manager
''' </summary>
Public Interface ILocalSyncManager
    ''' <summary>
    ''' Enables syncing with the master
    ''' </summary>
    Function EnableSyncing() As Task(Of BooleanResult)

    ''' <summary>
    ''' Disables syncing with the master
    ''' </summary>
    Function DisableSyncing() As Task(Of BooleanResult)

    ''' <summary>
    ''' Reloads the sync settings
    ''' </summary>
    Function ReloadSettings() As Task(Of BooleanResult)

    ''' <summary>
    ''' Invalidates a local media cache item
    ''' </summary>
    Function InvalidateLocalMediaCacheItem(mediaId As Integer) As Task(Of BooleanResult)

    ''' <summary>
    ''' Synchronises a media item with the master now
    ''' </summary>
    Function SyncMediaItemNow(mediaId As Integer) As Task(Of BooleanResult)
End Interface
End Namespace
