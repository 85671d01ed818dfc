#Region "Imports"


Imports GaldeLio.Common5
Imports System.Data.SqlClient
Imports System.Transactions
Imports GaldeLio.MyriadMediaEngineCore5.MediaItem
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Imports System.Web
Imports System.Windows.Media
Imports GaldeLio.Common5.TextFile

#End Region

Partial Public Class MyriadMedia

#Region "Set Item Status - Reserve / Discard Items"

    ''' <summary>
    ''' sets the status for the nominated item in the media table
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="itemStatus"></param>
    ''' <param name="itemStatusReference"></param>
    ''' <returns></returns>
    Public Async Function SetItemStatusAsync(mediaId As Integer, itemStatus As ItemStatusFlags, itemStatusReference As String,
                                             silentMode As Boolean) As Task(Of Boolean)

        Const Context As String = "SetItemStatusAsync"

        ___BRDebug.EnterMethod2(DebugMode.Normal, $"mediaId {mediaId}, status {itemStatus.ToString()}, silentMode {silentMode}", Context)
        Try

            ' Connection failures are caught by the outer Try and command failures by the inner
            ' one, so each is reported with its own message, and both return False.
            Using conn = Await _MyriadDatabase.GetNewDbConnectionAsync(False)
                Const sql = "UPDATE Media " & vbCrLf &
                          "SET ItemStatus=@itemStatus, ItemStatusReference=@itemStatusReference, LastModifiedDateUtc=GETUTCDATE() " & vbCrLf &
                          "WHERE ((MediaId=@mediaId) " & vbCrLf &
                          ")"

                Using cmdUpdate = New SqlCommand(sql, conn)

                    Try
                        cmdUpdate.Parameters.AddWithValue("@mediaId", mediaId)
                        cmdUpdate.Parameters.AddWithValue("@ItemStatus", itemStatus)
                        ' Blank or whitespace references are stored as NULL, so passing "" clears
                        ' any earlier reference.
                        cmdUpdate.Parameters.AddWithValue("@ItemStatusReference", If(Not String.IsNullOrWhiteSpace(itemStatusReference), itemStatusReference, DBNull.Value))

                        ' Success is reported whenever the update runs without throwing, so a
                        ' mediaId with no row (0 rows affected) still returns True.
                        Dim rowsAffected = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmdUpdate, 5, 250)
                        ___BRDebug.ExitMethod2(DebugMode.Normal, $"updated {rowsAffected} rows", Context)
                        Return True
                    Catch ex As Exception
                        ___BRDebug.ReportError($"setting the status for Media item {mediaId} to {itemStatus.ToString()}", ex, silentMode)
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed", Context)
                        Return False
                    End Try

                End Using
            End Using

        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection to the database to set the status for Media item {mediaId} to {itemStatus.ToString()}", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", Context)
            Return False
        End Try

    End Function ' SetItemStatusAsync

    ''' <summary>
    ''' sets the item status to the nominated reservation status
    ''' if the item does not exist, it will be created
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <returns></returns>
    Public Async Function ReserveItemAsync(mediaId As Integer, reservationStatus As ItemStatusFlags, title As String, subTitle As String,
                                           displayAs As String, displayBy As String, reservationReference As String, silentMode As Boolean) As Task(Of Boolean)

        Const Context As String = "ReserveItemAsync"

        ___BRDebug.EnterMethod2(DebugMode.Normal,
                             $"mediaId: {mediaId}, status: {reservationStatus.ToString()}, title: {title}, silentMode: {silentMode.ToString()}",
                            Context)

        ' A missing row and a row read back with a negative TotalLength are both treated as an
        ' empty slot.
        Dim existingItem = Await ReadItemStatusAsync(mediaId, silentMode)

        If existingItem Is Nothing OrElse existingItem.TotalLength < TimeSpan.Zero Then
            ' item does not already exist in the database
            If String.IsNullOrEmpty(title) Then
                ' An empty title falls back to the status's enum description, so the placeholder
                ' still shows a name.
                title = EnumFunctions.EnumDescription(reservationStatus)
            End If

            ' assume the total length is 0 until the app has identified and opened the item
            Dim itemToInsert = New MediaItem(mediaId, title, TimeSpan.Zero)

            With itemToInsert
                ' VB treats Nothing as equal to "", so both a null and an empty subTitle skip
                ' adding an artist.
                If subTitle > "" Then .AddArtist(0, subTitle)
                .DisplayAs = displayAs
                .DisplayBy = displayBy
                .ItemStatus = reservationStatus
                .ItemStatusReference = reservationReference

                ' Only Active and Reserved placeholders get a colour; other statuses keep the
                ' default BackColor.
                Select Case reservationStatus
                    Case ItemStatusFlags.ReservedForRecording
                        .BackColor = Colors.Gold
                    Case ItemStatusFlags.ReservedForImport
                        .BackColor = Colors.Red
                End Select
            End With

            ' Placeholder writes never add a history entry.
            Dim writeFlags = WriteMediaItemFlags.InhibitWriteHistory
            If silentMode Then writeFlags = writeFlags Or WriteMediaItemFlags.SilentMode
            Dim c = WriteItem(itemToInsert, Nothing, writeFlags)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Result:" & c.ToString(), Context)
            Return c
        Else
            ' can't insert the new item, it already exists
            Dim reserved = Await SetItemStatusAsync(mediaId, reservationStatus, reservationReference, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Result:" & reserved.ToString(), Context)
            Return reserved
        End If

    End Function ' ReserveItemAsync

    ''' <summary>
    ''' returns a reserved item to the PENDING state
    ''' if the supplied Item is an unused, newly added item from Nexgen forecast, the item will be returned to Imported state
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    Public Async Function ReleaseReservedItemAsync(mediaId As Integer, silentMode As Boolean) As Task(Of Boolean)

        Const Context As String = "ReleaseReservedItemAsync"

        ___BRDebug.EnterMethod2(DebugMode.Normal, $"mediaId: {mediaId},  silentMode: {silentMode.ToString()}", Context)

        Dim existingItem = Await ReadItemStatusAsync(mediaId, silentMode)

        Dim writeFlags As WriteMediaItemFlags

        ' Releasing an empty slot is treated as success, so repeated releases are harmless.
        If existingItem Is Nothing OrElse existingItem.TotalLength < TimeSpan.Zero Then
            ' item does not already exist in the database
            ' do nothing
            ___BRDebug.ExitMethod2(DebugMode.Normal, "item is empty, no work to do!", Context)
            Return True
        Else
            ' A zero TotalLength means the placeholder was never opened, so the row is deleted
            ' outright, bypassing recycle and history. Any row with a length, or with status 0,
            ' goes to Pending instead.
            If existingItem.ItemStatus <> MediaItem.ItemStatusFlags.Normal And existingItem.TotalLength = TimeSpan.Zero Then
                ' we've reserved this item, but never actually used it ...
                ' ... and this is the original Nexgen item (not a replicated or cloned item) ...
                ' ... return it to Imported status
                writeFlags = WriteMediaItemFlags.InhibitWriteHistory Or WriteMediaItemFlags.InhibitRecycle
                If silentMode Then writeFlags = writeFlags Or WriteMediaItemFlags.SilentMode

                Dim deleted = Await DeleteItemAsync(mediaId, Nothing, writeFlags)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Result:" & deleted.ToString(), Context)
                Return deleted

            Else
                ' The empty reference is stored as NULL, which clears the reservation reference on
                ' release.
                Dim c = Await SetItemStatusAsync(mediaId, ItemStatusFlags.Normal, "", silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Result:" & c.ToString(), Context)
                Return c
            End If

        End If

    End Function ' ReleaseReservedItemAsync

#End Region

End Class
