Imports System.Text
Imports DevComponents.WPF.Controls
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.MyriadConstants
Imports System.Data.Common
Imports GaldeLio.Common5.TaskHelpers
Imports GaldeLio.Multimedia5.Database
Imports GaldeLio.Common5.Database.DateRanges
Imports GaldeLio.Common5.Database.DbCoreShared
Imports GaldeLio.Common5.Database.DatabaseFn

''' <summary>
''' Provides access to the Log
''' </summary>
Partial Public Class MyriadLog
    Implements ILog, INotifyPropertyChanged

#Region "  Private Variables"

#End Region

#Region " Read Current MyriadLog"

    ''' <summary>
    ''' Reads the Log Item with the latest SequenceBase and SequenceIndex
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadLastSequence() As LogItemSequence Implements ILog.ReadLastSequence
        ' Both a failure and an empty log give Nothing, and neither is reported, so callers cannot
        ' tell them apart. The inner Try covers the query and the outer Try covers creating the
        ' connection.
        Try
            Using dbconn As SqlClient.SqlConnection = (_MyriadDatabase.GetNewDbConnection(False))
                ' Log order is SequenceBase then SequenceIndex. Every query in this class orders
                ' and compares on that pair.
                Dim sqlstr As String = "SELECT TOP 1 Reference,SequenceBase, SequenceIndex  FROM [" & _TableName & "] " &
                                       " ORDER BY SequenceBase DESC, SequenceIndex DESC"
                Using sqlcmd As New SqlClient.SqlCommand(sqlstr, dbconn)
                    Try
                        Using reader As SqlClient.SqlDataReader = ExecuteReaderRetry(sqlcmd, 5, 250)
                            If reader.Read = True Then
                                Return LogItemSequence.GetFromSqlReader(reader)
                            Else
                                Return Nothing
                            End If
                        End Using
                    Catch ex As Exception
                        Return Nothing
                    Finally
                        dbconn.Close()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ReadItemSequenceByOffset(ByVal sequenceBase As Integer, ByVal sequenceIndex As Integer, ByVal offset As Integer, ByVal silentMode As Boolean) As LogItemSequence Implements ILog.ReadItemSequenceByOffset

        Return ReadItemSequenceByOffset(New LogItemSequence(sequenceBase, sequenceIndex), offset, silentMode)

    End Function


    ''' <summary>
    ''' Reads the sequenceitem which is 'offset' no of items away
    ''' from the given sequence.  If Offset is negative, will read
    ''' 'backwards'
    ''' </summary>
    ''' <param name="sequence"></param>
    ''' <param name="offset"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadItemSequenceByOffset(ByVal sequence As LogItemSequence, ByVal offset As Integer, ByVal silentMode As Boolean) As LogItemSequence Implements ILog.ReadItemSequenceByOffset

        Dim sqlstr As String

        ' With offset 0 the window count is 1 when the exact sequence exists and no row comes back
        ' otherwise, so this works as an existence check.
        If offset = 0 Then
            'This is just needed to test for existence of a log item t that sequence
            sqlstr = "SELECT TOP 1 SequenceBase,SequenceIndex,Reference,COUNT(reference) OVER() NumberRows FROM [Log] " &
                     "WHERE [SequenceBase]=@SequenceBase AND [SequenceIndex]=@SequenceIndex"
        ElseIf offset > 0 Then
            'We are going FORWARD FROM THE GIVEN SEQUENCE BUT EXCLUDING the given sequence
            sqlstr = String.Format("SELECT TOP 1 res.SequenceBase,res.SequenceIndex,res.Reference,COUNT(res.reference) OVER() NumberRows " &
                                   "FROM (" &
                                    "SELECT TOP {0} SequenceBase,SequenceIndex,Reference " &
                                    "FROM [Log] WHERE ((SequenceBase=@SequenceBase AND SequenceIndex>@SequenceIndex) " &
                                    "OR (SequenceBase>@SequenceBase)) " &
                                    "ORDER BY SequenceBase ASC,SequenceIndex ASC) res " &
                                    "ORDER BY res.SequenceBase DESC,res.SequenceIndex DESC", offset)
        Else
            'We going backwards FROM THE GIVEN SEQUENCE BUT EXCLUDING THE GIVEN SEQUENCE
            sqlstr = String.Format("SELECT TOP 1 res.SequenceBase,res.SequenceIndex,res.Reference,COUNT(res.reference) OVER() NumberRows " &
                                       "FROM (" &
                                        "SELECT TOP {0} SequenceBase,SequenceIndex,Reference " &
                                        "FROM [Log] WHERE ((SequenceBase=@SequenceBase AND SequenceIndex<@SequenceIndex) " &
                                        "OR (SequenceBase<@SequenceBase)) " &
                                        "ORDER BY SequenceBase DESC,SequenceIndex DESC) res " &
                                        "ORDER BY res.SequenceBase ASC,res.SequenceIndex ASC", Math.Abs(offset))
        End If
        sqlstr = ProcessSqlString(sqlstr)

        Try

            Using dbconn As SqlClient.SqlConnection = (_MyriadDatabase.GetNewDbConnection(False))

                Using sqlcmd As New SqlClient.SqlCommand(sqlstr, dbconn)

                    sqlcmd.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequence.SequenceBase
                    sqlcmd.Parameters.Add("@SequenceIndex", SqlDbType.Int).Value = sequence.SequenceIndex

                    Try

                        Using reader As SqlClient.SqlDataReader = ExecuteReaderRetry(sqlcmd, 5, 250)

                            If reader.Read = True Then
                                ' COUNT(...) OVER() counts the rows the inner TOP {0} found. Fewer
                                ' rows than |offset| means the log ran out in that direction, and
                                ' the outer TOP 1 would return the farthest item rather than the
                                ' one asked for. Example: offset 3 with only 2 later items gives
                                ' NumberRows 2, so Nothing is returned.
                                If SafeItem(Of Integer)(reader, "NumberRows", 0) < Math.Abs(offset) Then Return Nothing
                                Return LogItemSequence.GetFromSqlReader(reader)
                            Else
                                Return Nothing
                            End If

                        End Using

                    Catch ex As Exception
                        ReportError("reading the Log item at offset " & offset & " from sequence " & sequence.SequenceBase & "/" & sequence.SequenceIndex, ex, silentMode)
                        Return Nothing
                    Finally
                        dbconn.Close()
                    End Try

                End Using
            End Using
        Catch ex As Exception
            ReportError("opening the connection/command to read the Log item at offset " & offset & " from sequence " & sequence.SequenceBase & "/" & sequence.SequenceIndex, ex, silentMode)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    '''     Calculates the Sequence to use for inserting a Log item before the given
    ''' itemSequence.  Returns nothing if the decided itemSequence belongs to a 
    ''' Clock that does not exist, unless the allowEmptyHourCreation flag is set and
    ''' the definition of the Clock to use has been found.
    ''' </summary>
    ''' <param name="itemSequence"></param>
    ''' <param name="allowEmptyHourCreation"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInsertSequenceBefore(ByVal itemSequence As LogItemSequence, ByVal allowEmptyHourCreation As Boolean, ByVal silentMode As Boolean) As LogItemSequence Implements ILog.GetInsertSequenceBefore
        ' An Integer compared with Nothing is compared with 0, so a base of 0 is treated as no
        ' sequence.
        If itemSequence.SequenceBase = Nothing Then Return Nothing
        Dim thisdatetime As DateTime = LogItemSequence.GetUtcDateTimeFromSequenceBase(itemSequence.SequenceBase)
        ' An index of 0 is the hour start record, which is the one ReadHourStartItem reads.
        ' Nothing can go before it in the same hour, so the insert moves to the end of the
        ' previous hour.
        If itemSequence.SequenceIndex = Nothing Then
            'If we are trying to insert before the hour sequence then try the previous hour start sequence
            thisdatetime = thisdatetime.AddHours(-1)
            ' thisdatetime now refers to the previous hour, so any AddEmptyHour call below creates
            ' that hour and not the original one.
            itemSequence = GetSequencesLastIndex(LogItemSequence.GetSequenceBaseFromUtcDateTime(thisdatetime))
        End If

        Dim hourexists As DbCoreShared.QaeModeEnum
        ' When ReadHourMode returns False, the hour is only created if the caller allowed it.
        ' Otherwise no insertion sequence is offered.
        If ReadHourMode(itemSequence.SequenceBase, hourexists, silentMode) = False Then
            If allowEmptyHourCreation = False Then Return Nothing
            If AddEmptyHour(thisdatetime, silentMode) = False Then Return Nothing
        End If

        ' The nearest earlier item may belong to an earlier hour, or may not exist at all. The
        ' check on the next line covers both cases.
        Dim prevSequence As LogItemSequence = ReadItemSequenceByOffset(itemSequence, -1, silentMode)
        If (prevSequence.SequenceBase) = Nothing Or Not (prevSequence.SequenceBase = itemSequence.SequenceBase) Then prevSequence = GetSequenceWithHourStartIndex(thisdatetime)
        Return GetSequenceBetween(prevSequence, itemSequence)

    End Function

    ''' <summary>
    ''' Given a 'prev' and 'post' sequence return an INSERTION sequence, part way between
    ''' the two (if possible).
    ''' </summary>
    ''' <param name="prevItemSequence"></param> The sequence preceding the gap
    ''' <param name="postItemSequence"></param> The sequence following the gap
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSequenceBetween(ByVal prevItemSequence As LogItemSequence, ByVal postItemSequence As LogItemSequence) As LogItemSequence Implements ILog.GetSequenceBetween
        ' Insertion points are only calculated inside a single hour, so sequences from different
        ' bases give Nothing.
        If prevItemSequence.SequenceBase <> postItemSequence.SequenceBase Then Return Nothing

        'Calculate a prospective new sequenceindex partway between the two
        Dim newindex As Integer = CInt(Math.Floor(prevItemSequence.SequenceIndex + ((CDbl(postItemSequence.SequenceIndex) - prevItemSequence.SequenceIndex) / SequenceSplitFactor())))
        If newindex <= prevItemSequence.SequenceIndex OrElse newindex >= postItemSequence.SequenceIndex Then Return Nothing

        Return New LogItemSequence(postItemSequence.SequenceBase, newindex)
    End Function

    ''' <summary>
    ''' Calculates the Sequence to use for inserting after the log item with Reference logReference.
    ''' Returns nothing if the decided itemSequence belongs to a Clock that does not exist, unless
    ''' the allowEmptyHourCreation flag is set and the definition of the Clock to be used has been found.
    ''' </summary>
    ''' <param name="itemSequence"></param>
    ''' <param name="allowEmptyHourCreation"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInsertSequenceAfter(ByVal itemSequence As LogItemSequence, ByVal allowEmptyHourCreation As Boolean, ByVal silentMode As Boolean) As LogItemSequence Implements ILog.GetInsertSequenceAfter
        'no sequence? return nothing
        If itemSequence.SequenceBase = Nothing Then Return Nothing

        Dim thisdatetime As DateTime = LogItemSequence.GetUtcDateTimeFromSequenceBase(itemSequence.SequenceBase)
        'if last sequence, place on clock after
        If itemSequence.SequenceIndex = SequenceLastHourIndex() Then
            'If we are trying to insert after the last item in the hour then try the next hours start sequence
            thisdatetime = thisdatetime.AddHours(1)
            ' thisdatetime has moved on one hour to match this sequence, so AddEmptyHour below
            ' creates the following hour.
            itemSequence = GetSequencesHourStartIndex(LogItemSequence.GetSequenceBaseFromUtcDateTime(thisdatetime))

        End If

        Dim hourexists As DbCoreShared.QaeModeEnum
        If ReadHourMode(itemSequence.SequenceBase, hourexists, silentMode) = False Then
            If allowEmptyHourCreation = False Then Return Nothing
            If AddEmptyHour(thisdatetime, silentMode) = False Then Return Nothing
        End If

        Dim followingSequence As LogItemSequence = ReadItemSequenceByOffset(itemSequence, 1, silentMode)
        ' When the next item is in a later hour or missing, the hour's last index is used as the
        ' upper bound, so the result stays inside this hour.
        If followingSequence.SequenceBase = Nothing Or Not followingSequence.SequenceBase = itemSequence.SequenceBase Then followingSequence = GetSequencesLastIndex(itemSequence)
        Return GetSequenceBetween(itemSequence, followingSequence)

    End Function

    Private Enum ReadSingleItemPositionEnum
        ExactItem
        NextItem
        PreviousItem
    End Enum

    ''' <summary>
    ''' Reads the log item which is at 'position' relative to the supplied startReference
    ''' </summary>
    ''' <param name="startReference"></param>
    ''' <param name="position"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadSingleItem(ByVal startReference As Integer, ByVal position As ReadSingleItemPositionEnum, ByVal additionalInfo As LogItem.AdditionalInfoEnum) As LogItem
        Const DebugLevel As Integer = DebugMode.Maximum
        EnterMethod2(DebugLevel, "Reference:" & startReference & ",position:" & position.ToString & ", additionalInfo:" & additionalInfo.ToString)

        ' Reference 0 counts as no reference.
        If startReference = Nothing Then
            Append("No Log Reference specifed when calling ReadSingleItem", DebugMode.Normal, DebugIndent.None)
            ExitMethod2(DebugMode.Maximum, "")
            Return Nothing
        End If

        Try

            Using dbconn As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)

                Dim requiredFields As String = "*"

                Dim sb As New StringBuilder(String.Format("SELECT TOP 1 T1.{0} ", requiredFields))

                'Do we need to LEFT OUTER JOIN to check for reference first if only existence of reference if required?
                If (additionalInfo And LogItem.AdditionalInfoEnum.HasNotes) <> 0 Then
                    sb.Append(",[LogNotes].Reference AS FirstNoteReference")
                End If
                sb.Append(" FROM [Log] AS T1 ")

                'The join should/does use a SeekIndex if there is one
                If (additionalInfo And LogItem.AdditionalInfoEnum.HasNotes) <> 0 Then sb.Append(" OUTER APPLY (SELECT TOP 1 Reference FROM [LogNotes] WHERE [LogNotes].LogReference=T1.Reference) [LogNotes]")

                'At the end of the day we are stuffed unless we can use a Seek on an index

                Dim wherestring As String = ""
                Dim orderstring As String = ""

                Select Case position
                Case ReadSingleItemPositionEnum.ExactItem
                    wherestring = " WHERE (T1.Reference = @startReference)"
                    orderstring = " ORDER BY T1.SequenceBase, T1.SequenceIndex"
                Case ReadSingleItemPositionEnum.NextItem
                    ' T2 holds the position of the start item. If the reference does not exist T2
                    ' is empty, no row is returned, and the result is Nothing.
                    sb.Append(",(SELECT SequenceBase, SequenceIndex FROM [Log] WHERE Reference = @startReference) AS T2 ")
                    ' This is strictly after the start position, so the start item itself is never
                    ' returned.
                    wherestring = " WHERE ((T1.SequenceBase = T2.SequenceBase And T1.SequenceIndex > T2.SequenceIndex) Or T1.SequenceBase > T2.SequenceBase)"
                    orderstring = " ORDER BY T1.SequenceBase, T1.SequenceIndex"
                Case ReadSingleItemPositionEnum.PreviousItem
                    sb.Append(",(SELECT SequenceBase, SequenceIndex FROM [Log] WHERE Reference = @startReference) AS T2 ")
                    wherestring = " WHERE ((T1.SequenceBase = T2.SequenceBase And T1.SequenceIndex < T2.SequenceIndex) Or T1.SequenceBase < T2.SequenceBase)"
                    ' Descending order makes TOP 1 the nearest earlier item and not the first item
                    ' in the log.
                    orderstring = " ORDER BY T1.SequenceBase DESC, T1.SequenceIndex DESC"
                End Select

                Dim sqlstr As String = sb.ToString

                sqlstr = ProcessSqlString(sqlstr)
                ' The WHERE and ORDER BY parts are processed separately from the SELECT text
                ' before all three are joined into one command.
                wherestring = ProcessSqlString(wherestring)
                orderstring = ProcessSqlString(orderstring)

                Using sqlcmd As New SqlClient.SqlCommand(sqlstr & wherestring & orderstring, dbconn)

                    sqlcmd.Parameters.Add("@startReference", SqlDbType.Int).Value = startReference

                    Try
                        Using reader As SqlClient.SqlDataReader = ExecuteReaderRetry(sqlcmd, 5, 250)
                            Dim li As New LogItem

                            ' A row that FillLogItemFromSqlReader cannot fill is treated the same
                            ' as no row.
                            If reader.Read AndAlso FillLogItemFromSqlReader(li, reader, additionalInfo, True) Then
                                ExitMethod2(DebugMode.Maximum, "")
                                Return li
                            Else
                                ExitMethod2(DebugMode.Maximum, "Failed")
                                Return Nothing
                            End If
                        End Using

                    Catch ex As Exception
                        ReportError("reading the first Log item from " & startReference, ex, True)
                        ExitMethod2(DebugMode.Maximum, "")
                        Return Nothing
                    Finally
                        dbconn.Close()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ReportError("opening the connection/command to read the first Log item from " & startReference, ex, True)
            ExitMethod2(DebugMode.Maximum, "")
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the LogItem associated with the given reference
    ''' </summary>
    ''' <param name="reference"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadItem(ByVal reference As Integer, ByVal additionalInfo As LogItem.AdditionalInfoEnum) As LogItem Implements ILog.ReadItem
        If reference = Nothing Then
            Append("No Log Reference specifed when calling ReadItem", DebugMode.Normal, DebugIndent.None)
            Return Nothing
        End If
        Return ReadSingleItem(reference, ReadSingleItemPositionEnum.ExactItem, additionalInfo)
    End Function

    ''' <summary>
    ''' Returns the LogItem which follows the log item with the given reference
    ''' </summary>
    ''' <param name="reference"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadNextItem(ByVal reference As Integer, ByVal additionalInfo As LogItem.AdditionalInfoEnum) As LogItem Implements ILog.ReadNextItem
        Const DebugLevel As Integer = DebugMode.Maximum
        EnterMethod(DebugLevel, "reference:" & reference.ToString)

        If reference = Nothing Then
            ExitMethod(DebugLevel, "No log reference specified")
            Return Nothing
        End If

        Dim nextItem As LogItem = ReadSingleItem(reference, ReadSingleItemPositionEnum.NextItem, additionalInfo)

        If nextItem Is Nothing Then
            ExitMethod(DebugLevel, "No 'next' item found")
            Return Nothing
        End If
        ExitMethod(DebugLevel, "Returning " & nextItem.Reference.ToString)
        Return nextItem
    End Function

    ''' <summary>
    ''' Returns the LogItem which preceeds the log item with the given reference
    ''' </summary>
    ''' <param name="reference"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadPreviousItem(ByVal reference As Integer, ByVal additionalInfo As LogItem.AdditionalInfoEnum) As LogItem Implements ILog.ReadPreviousItem
        Const DebugLevel As Integer = DebugMode.Maximum
        EnterMethod(DebugLevel, "Reference=" & reference.ToString)
        If reference = Nothing Then
            ExitMethod(DebugLevel, "No log reference specified")
            Return Nothing
        End If

        Dim prevItem As LogItem = ReadSingleItem(reference, ReadSingleItemPositionEnum.PreviousItem, additionalInfo)
        If prevItem Is Nothing Then
            ExitMethod(DebugLevel, "No 'previous' item found")
            Return Nothing
        End If
        ExitMethod(DebugLevel, "Returning " & prevItem.Reference.ToString)
        Return prevItem
    End Function

#Region "Specific Items"

    Public Function ReadHourStartItem(ByVal sequenceBase As Integer, silentMode As Boolean) As ILog.HourStartItem Implements ILog.ReadHourStartItem
        If sequenceBase.Equals(Nothing) Then
            Append("No SequenceBase specifed when calling ReadHourStartItem", DebugMode.Normal, DebugIndent.None)
            Return Nothing
        End If

        Try

            Using dbconn As SqlClient.SqlConnection = _MyriadDatabase.GetNewDbConnection(False)


                Dim selectstr As String = "Reference,SequenceBase,Information1,Information2,InformationString3,ItemFlags,ItemTitle,ItemReference,CreatedDateUtc,LastModifiedDateUtc"


                ' SequenceIndex 0 is the hour start record, which holds the hour's mode, shifts
                ' and show details.
                Dim sqlstr As String = String.Format("SELECT TOP 1 {0} FROM [" & _TableName & "]", selectstr) &
                                       " WHERE [SequenceBase]=@SequenceBase and SequenceIndex=0;"

                Using sqlcmd As New SqlClient.SqlCommand(sqlstr, dbconn)

                    sqlcmd.Parameters.Add("@SequenceBase", SqlDbType.Int).Value = sequenceBase

                    Using reader As SqlClient.SqlDataReader = ExecuteReaderRetry(sqlcmd, 5, 250)

                        ' Both an hour with no start record and a failed Read give Nothing rather
                        ' than an empty item.
                        If reader.HasRows = False Then Return Nothing
                        If reader.Read = False Then Return Nothing
                        Dim hsi As New ILog.HourStartItem
                        FillHourStartItem(hsi, reader)
                        reader.Close()
                        Return hsi

                    End Using
                End Using

            End Using
        Catch ex As SqlClient.SqlException
            ' The hour is shown in local time in the message, while the base itself is UTC.
            ReportError($"opening a connection to the database to read the hour start item for the hour '{LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase).ToLocalTime()}'", ex, silentMode)
            Return Nothing
        Catch ex As Exception
            ReportError($"opening a connection to the database to read the hour start item for the hour '{LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase).ToLocalTime()}'", ex, silentMode)
            Return Nothing
        End Try
    End Function

    Public Function ReadHourStartItem(hourDateTime As Date, silentMode As Boolean) As ILog.HourStartItem Implements ILog.ReadHourStartItem
        ' The date is converted to UTC before the base is derived. A Date whose Kind is
        ' Unspecified is treated as local by ToUniversalTime.
        Return ReadHourStartItem(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourDateTime.ToUniversalTime), silentMode)
    End Function

    ''' <summary>
    ''' Takes an AllSql select query, a populated reader and a blank hourStartItem and populates the hourStartItem
    ''' </summary>
    ''' <param name="hourStartItem"></param>
    ''' <param name="reader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FillHourStartItem(ByVal hourStartItem As ILog.HourStartItem, ByVal reader As SqlClient.SqlDataReader) As Boolean
        ' Nothing is filled if either argument is missing.
        If reader Is Nothing OrElse hourStartItem Is Nothing Then Return False

        With hourStartItem
            .Reference = SafeItem(Of Integer)(reader, "Reference", 0)
            .SequenceBase = SafeItem(Of Integer)(reader, "SequenceBase", 0)
            ' The start time is derived from the base rather than read from a column.
            .HourStartDateTimeUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(.SequenceBase)
            ' The mode is read from the Single column Information1 and converted to QaeModeEnum. A
            ' missing value gives 0.
            Dim dummyfloatvalue As Single = SafeItem(Of Single)(reader, "Information1", Nothing)
            .HourMode = CType(dummyfloatvalue, DbCoreShared.QaeModeEnum)
            ' Only positive values set SelectedAskedYear, so 0 or a missing Information2 leaves it
            ' unchanged.
            dummyfloatvalue = SafeItem(Of Short)(reader, "Information2", Nothing)
            If dummyfloatvalue > 0 Then .SelectedAskedYear = CShort(dummyfloatvalue)
            .ShiftsString = SafeItem(reader, "InformationString3", "")
            .HourFlags = SafeItem(Of LogItemFlagsEnum)(reader, "ItemFlags", Nothing)
            .ShowTitle = SafeItem(reader, "ItemTitle", "")
            .ShowReference = SafeItem(reader, "ItemReference", "")
            ' The dates are stored in UTC and returned in local time.
            .CreatedDateTime = SafeItem(reader, "CreatedDateUtc", DateTime.MinValue).ToLocalTime
            .LastModifiedDateTime = SafeItem(reader, "LastModifiedDateUtc", DateTime.MinValue).ToLocalTime
        End With


        Return True
    End Function

#End Region


#End Region

End Class
