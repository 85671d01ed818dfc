' Deletes a station attribute and reads the child attribute numbers that occur on media alongside
' a given parent attribute, both against SQL Server. DeleteStationAttributeAsync opens its own
' connection and hands it to DeleteStationAttributeByCnAsync. That method enlists the connection
' in a ReadCommitted transaction scope, deletes any default schedule rules for a category
' attribute first, and then deletes the attribute row, so both changes commit or roll back
' together. ReadActiveChildAttributesForParentAttributeAsync runs a single query and returns
' Nothing on any failure.
#Region "Imports"

Imports System.Data
Imports System.Data.SqlClient
Imports System.Management
Imports System.Transactions
Imports GaldeLio.Common5
Imports GaldeLio.Common5.DatabaseCommon
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.SystemCommon
Imports GaldeLio.Common5.User
Imports GaldeLio.Common5.XMLLogging
Imports GaldeLio.Directory5
Imports GaldeLio.LicensingCore5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngine
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5.Media

#End Region 'Imports

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

#Region "Methods"
#Region "Sub"


#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns False without touching the database when no attribute is given. Otherwise the
    ''' connection exists only for this call and is disposed once the delete finishes.
    ''' </summary>
    Public Async Function DeleteStationAttributeAsync(attribute As StationAttribute, silentMode As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod()
        If attribute Is Nothing Then
            ___BRDebug.ExitMethod("no attribute supplied")
            Return False
        End If

        Try
            Using cn As SqlConnection = Await GetNewDbConnectionAsync(False)
                Dim result As Boolean = Await DeleteStationAttributeByCnAsync(cn, attribute, silentMode)
                ___BRDebug.ExitMethod("result: " & result.ToString())
                Return result
            End Using
        Catch ex As Exception
            ' Reached when opening the connection fails, or when the inner method throws outside
            ' its own handlers. The silentMode flag is passed on to the error report as-is.
            ___BRDebug.ReportError(String.Format("getting a database connection to delete the station attribute {0}", attribute.ToString()), ex, silentMode)
            ___BRDebug.ExitMethod("failed")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The caller owns the connection, which must already be usable. The attribute must not be
    ''' Nothing, because it is formatted for the debug log before any check. The wrapper above is
    ''' where that check happens.
    ''' </summary>
    Public Async Function DeleteStationAttributeByCnAsync(cn As SqlConnection, attribute As StationAttribute, silentMode As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, String.Format("{0}", attribute.ToString()))
        Dim attr As StationAttribute = attribute

        Using scope As TransactionScope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
            Dim sql As String
            Try
                ' Enlisting ties every command below to the scope's transaction. Without it, the
                ' rules delete could persist even after a later failure.
                cn.EnlistTransaction(Transaction.Current)
                ___BRDebug.Append("Trying to delete StationAttribute's Default Rules " & attr.ToString(), DebugMode.Normal, DebugIndent.None)
                ' Only category attributes have default rules removed. Other attribute types go
                ' straight to deleting the attribute row.
                If attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category Then
                    Using rulesCmd As New SqlCommand("DELETE FROM ScheduleRules WHERE StationId=@stationId AND ItemType=@ItemType AND (SetType=@SetType or SetType=@LegacyCategorySetType) AND AttributeNumber=@AttributeNumber", cn)
                        rulesCmd.Parameters.AddWithValue("@StationId", attr.StationId)
                        rulesCmd.Parameters.AddWithValue("@ItemType", CInt(attr.ItemType))
                        ' Rules are matched on either SetType 100 or 1001. This means a rule
                        ' stored under either value is removed in the same statement.
                        rulesCmd.Parameters.AddWithValue("@LegacyCategorySetType", 1001)
                        rulesCmd.Parameters.AddWithValue("@SetType", 100)
                        rulesCmd.Parameters.AddWithValue("@AttributeNumber", attr.AttributeNumber)
                        Try
                            ' This call is synchronous with retry arguments 5 and 250, unlike the
                            ' asynchronous retry used for the attribute delete, which passes 5 and
                            ' 10.
                            DatabaseFn.ExecuteNonQueryRetry(rulesCmd, 5, 250)
                        Catch exRules As Exception
                            ___BRDebug.ReportError(String.Format("removing the existing Default Category Rules for {0} for  station {1}", attr.Description, attr.StationId), exRules, silentMode)
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
                            ' Returning here skips deleting the attribute, and the uncompleted
                            ' scope rolls back any part of the rules delete.
                            Return False
                        End Try
                    End Using
                End If

                ___BRDebug.Append("Trying to delete StationAttribute " & attr.ToString(), DebugMode.Normal, DebugIndent.None)
                sql = "DELETE FROM [StationAttributes] WHERE StationId=@StationId AND ItemType=@ItemType AND AttributeType=@AttributeType AND AttributeNumber=@AttributeNumber"
                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.Add("@StationId", SqlDbType.Int).Value = attr.StationId
                    cmd.Parameters.Add("@ItemType", SqlDbType.Int).Value = attr.ItemType
                    cmd.Parameters.Add("@AttributeType", SqlDbType.Int).Value = attr.AttributeType
                    cmd.Parameters.Add("@AttributeNumber", SqlDbType.Int).Value = attr.AttributeNumber
                    Try
                        ' Zero affected rows is logged but is not treated as failure. Deleting an
                        ' attribute that does not exist still completes the scope, so any category
                        ' rules removed above are committed.
                        If Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 10) = 0 Then
                            ___BRDebug.Append("no attribute removed, might have not existed", DebugMode.Normal, DebugIndent.None)
                        End If
                    Catch exDelete As Exception
                        ___BRDebug.ReportError(String.Format("deleting the station attribute {0} from the database", attr.ToString()), exDelete, silentMode)
                        ___BRDebug.ExitMethod("failed to write delete station attribute")
                        Return False
                    End Try
                End Using

                ' Complete must come before the scope is disposed at End Using. Every earlier
                ' Return False skips it, which causes the enlisted deletes to roll back.
                scope.Complete()
                ___BRDebug.ExitMethod("success")
                Return True
            Catch ex As Exception
                ' Catches failures outside the two command-level handlers, such as enlisting the
                ' connection. It returns False with the scope left uncompleted.
                ___BRDebug.ReportError(String.Format("completing deleting the station attribute {0}", attr.ToString()), ex, silentMode)
                ___BRDebug.ExitMethod("failed")
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns distinct child attribute numbers for the station. A number is included when a media
    ''' item carries both that child attribute and the given parent attribute number, and the media
    ''' is of the requested item type.
    ''' </summary>
    Public Overrides Async Function ReadActiveChildAttributesForParentAttributeAsync(stationId As Integer, itemType As MediaItemTypes, parentAttributeType As AttributeTypeInfo.AttributesTypeEnum, parentAttributeNumber As Integer, childAttributeType As AttributeTypeInfo.AttributesTypeEnum, silentMode As Boolean) As Task(Of List(Of Integer))
        Try
            Using cn As SqlConnection = Await GetNewDbConnectionAsync(False)
                Try
                    Dim result As New List(Of Integer)
                    ' The parent subquery picks media carrying the parent attribute, which are
                    ' then joined to Media and to child attribute rows. The WHERE test on
                    ' Media.ItemType only passes where a Media row was joined through the parent
                    ' match. As a result, child rows on media without the parent attribute drop
                    ' out despite the outer joins.
                    Dim sql As String = "SELECT  DISTINCT  ChildAttr.AttributeNumber as ChildNumber" & vbCrLf &
                        "FROM            Media RIGHT OUTER JOIN" & vbCrLf &
                        "                             (SELECT        MediaId, AttributeNumber" & vbCrLf &
                        "                               FROM            MediaAttributes" & vbCrLf &
                        "                               WHERE        (StationId = @StationId) AND (AttributeType = @ParentAttributeType) AND (AttributeNumber = @parentAttributeNumber)) AS ParentAttr ON Media.MediaId = ParentAttr.MediaId RIGHT OUTER JOIN" & vbCrLf &
                        "                         MediaAttributes AS ChildAttr ON ParentAttr.MediaId = ChildAttr.MediaId" & vbCrLf &
                        "WHERE      Media.ItemType=@ItemType  AND  (ChildAttr.StationId = @StationId) AND (ChildAttr.AttributeType = @childAttributeType)"
                    Using cmd As New SqlCommand(sql, cn)
                        cmd.Parameters.AddWithValue("@stationid", stationId)
                        cmd.Parameters.AddWithValue("@itemType", CInt(itemType))
                        cmd.Parameters.AddWithValue("@ParentAttributeType", parentAttributeType)
                        cmd.Parameters.AddWithValue("@ParentAttributeNumber", parentAttributeNumber)
                        cmd.Parameters.AddWithValue("@ChildAttributeType", childAttributeType)
                        Try
                            Using reader As SqlDataReader = Await cmd.ExecuteReaderAsync()
                                While Await reader.ReadAsync()
                                    ' A NULL ChildNumber is read as 0, so 0 can appear in the
                                    ' list.
                                    result.Add(DatabaseFn.SafeItem(Of Integer)(reader, "ChildNumber", 0))
                                End While
                            End Using
                        Catch exRead As Exception
                            ' A read failure is reported and Nothing is returned rather than
                            ' an empty or partly filled list.
                            ___BRDebug.ReportError(String.Format("reading the list of active attributes within {0} {1} from the database", parentAttributeType, parentAttributeNumber), exRead, silentMode)
                            Return Nothing
                        End Try
                    End Using
                    ' An empty list means the query ran and found no matches. Nothing means a
                    ' failure was reported, so callers can distinguish the two.
                    Return result
                Catch exCommand As Exception
                    ' Catches errors raised while building the command or its parameters, outside
                    ' the narrower read handler.
                    ___BRDebug.ReportError($"creating a SQL Command to read the list of active attributes within {parentAttributeType} {parentAttributeNumber} from the database", exCommand, silentMode)
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            ' Reached when the connection cannot be opened. The message carries the parent
            ' attribute type and number for context.
            ___BRDebug.ReportError($"opening a connection to the database to read the list of active attributes within {parentAttributeType} {parentAttributeNumber}", ex, silentMode)
            Return Nothing
        End Try
    End Function

#End Region 'Functions
#End Region 'Methods
End Class
