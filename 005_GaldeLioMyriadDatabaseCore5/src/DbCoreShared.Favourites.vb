Imports System.IO
Imports System.Threading
Imports GaldeLio.MyriadCore5.Connections.Responses

' The favourite sets' folders and files.
Partial Public Class DbCoreShared

    ''' <summary>
    ''' The shared data folder's favourites folder (SharedSettings.FileLocations.Favourites), set
    ''' with the database's file locations. Shared sets are kept below it per station, network
    ''' sets in its Network folder.
    ''' </summary>
    Public Shared Property SharedFavouritesDirectory As String = ""

    ''' <summary>
    ''' The folder of a kind of favourite sets for a station: personal sets in the signed-in user's
    ''' own folder (or this computer's local files when nobody is signed in), shared sets in the
    ''' shared favourites folder's "Station n" folder (the folder itself for station 0), network
    ''' sets in its Network folder. "" when the folder is not known.
    ''' </summary>
    Public Shared Function GetFavouritesDirectory(stationId As Integer, setType As FavouritesTypeEnum) As String
        Select Case setType
            Case FavouritesTypeEnum.Personal
                Dim userFolder As String = MyriadUser.CurrentUser?.Preferences?.BaseDirectory
                If String.IsNullOrEmpty(userFolder) Then userFolder = Common5.___BRGeneral.GetLocalFilesDirectory("")
                Return Path.Combine(userFolder, "Favourites")
            Case FavouritesTypeEnum.Shared
                If String.IsNullOrEmpty(SharedFavouritesDirectory) Then Return ""
                Return If(stationId > 0, Path.Combine(SharedFavouritesDirectory, $"Station {stationId}"), SharedFavouritesDirectory)
            Case FavouritesTypeEnum.Network
                If String.IsNullOrEmpty(SharedFavouritesDirectory) Then Return ""
                Return Path.Combine(SharedFavouritesDirectory, "Network")
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>The folder of a kind of favourite sets for a station, as a URI (Nothing when not known).</summary>
    Public Shared Function GetFavouritesUri(stationId As Integer, setType As FavouritesTypeEnum) As Uri
        Dim folder As String = GetFavouritesDirectory(stationId, setType)
        If String.IsNullOrEmpty(folder) Then Return Nothing
        Return New Uri(Path.GetFullPath(folder) & Path.DirectorySeparatorChar)
    End Function

    ''' <summary>The list of a kind of favourite sets for a station, read from its folder.</summary>
    Public Shared Function CreateFavouriteSetList(setType As FavouritesTypeEnum, stationId As Integer, features As LibraryFilters.FilterFeatures,
                                                  folder As Uri, statusCallback As Action, cancelToken As CancellationToken?) As FavouriteSetList
        Dim list As New FavouriteSetList(setType, stationId, If(folder, GetFavouritesUri(stationId, setType)))
        list.Update(setType, stationId, features, statusCallback, cancelToken)
        Return list
    End Function

    ''' <summary>
    ''' A new, empty set file of the kind for the signed-in user's favourites station ("Untitled
    ''' Set n", the first number free); newFilename.Message is the file's name.
    ''' </summary>
    Public Shared Function CreateNewSet(setType As FavouritesTypeEnum, ByRef newFilename As SimpleResult) As SimpleResult
        Dim stationId As Integer = If(MyriadUser.CurrentUser?.FavouritesStationId, 0)
        Dim folder As String = GetFavouritesDirectory(stationId, setType)
        If String.IsNullOrEmpty(folder) Then
            newFilename = New SimpleResult(False, "The favourites folder is not known")
            Return newFilename
        End If
        Dim filename As String = FreeSetFilename(folder, "Untitled Set")
        Dim newSet As New FavouritesSet(setType, Nothing, stationId) With {.Title = Path.GetFileNameWithoutExtension(filename)}
        Dim saved As BooleanResult = newSet.SaveToFile(filename)
        newFilename = If(saved.Result, New SimpleResult(True, Path.GetFileName(filename)), New SimpleResult(False, saved.FailOrExceptionMessage()))
        Return newFilename
    End Function

    ''' <summary>A new, empty set of the kind (see CreateNewSet), opened.</summary>
    Public Shared Function CreateSet(setType As FavouritesTypeEnum, ByRef createdSet As FavouritesSet) As BooleanResult
        Dim newFilename As SimpleResult = Nothing
        Dim result As SimpleResult = CreateNewSet(setType, newFilename)
        If Not result.Result Then Return New BooleanResult(False, result.Message)
        Dim stationId As Integer = If(MyriadUser.CurrentUser?.FavouritesStationId, 0)
        createdSet = New FavouritesSet(setType, Path.Combine(GetFavouritesDirectory(stationId, setType), result.Message), stationId)
        Return New BooleanResult(True)
    End Function

    ''' <summary>
    ''' A copy of a set file beside it ("name Copy", "name Copy 2" …) titled after its file;
    ''' newFilename.Message is the copy's file name.
    ''' </summary>
    Public Shared Function DuplicateSet(filename As String, ByRef newFilename As SimpleResult) As SimpleResult
        filename = FavouriteSetList.NormalisePath(filename)
        If String.IsNullOrEmpty(filename) OrElse Not File.Exists(filename) Then
            newFilename = New SimpleResult(False, "There is no favourites set to copy")
            Return newFilename
        End If
        Try
            Dim folder As String = Path.GetDirectoryName(filename)
            Dim copyName As String = FreeSetFilename(folder, Path.GetFileNameWithoutExtension(filename) & " Copy")
            Dim copy As New FavouritesSet(FavouritesTypeEnum.Personal, filename, 0)
            copy.Title = Path.GetFileNameWithoutExtension(copyName)
            Dim saved As BooleanResult = copy.SaveToFile(copyName)
            newFilename = If(saved.Result, New SimpleResult(True, Path.GetFileName(copyName)), New SimpleResult(False, saved.FailOrExceptionMessage()))
        Catch ex As Exception
            newFilename = New SimpleResult(ex)
        End Try
        Return newFilename
    End Function

    ''' <summary>Deletes a set file.</summary>
    Public Shared Function DeleteSet(filename As String) As BooleanResult
        filename = FavouriteSetList.NormalisePath(filename)
        Try
            If String.IsNullOrEmpty(filename) OrElse Not File.Exists(filename) Then Return New BooleanResult(False, "The favourites set file is not there")
            File.Delete(filename)
            Return New BooleanResult(True)
        Catch ex As Exception
            Return New BooleanResult(False, ex)
        End Try
    End Function

    ''' <summary>"title.xml" in the folder, or "title n.xml" with the first free number from 2.</summary>
    Private Shared Function FreeSetFilename(folder As String, title As String) As String
        Dim candidate As String = Path.Combine(folder, title & FavouritesSet.FILE_EXTENSION)
        Dim number As Integer = 2
        While File.Exists(candidate)
            candidate = Path.Combine(folder, $"{title} {number}{FavouritesSet.FILE_EXTENSION}")
            number += 1
        End While
        Return candidate
    End Function

End Class
