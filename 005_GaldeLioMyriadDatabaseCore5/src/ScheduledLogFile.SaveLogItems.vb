Imports System.IO
Imports GaldeLio.Common5

''' <summary>
''' Saving log items to a file, for the playout's log view (007) to export a selection.
''' </summary>
Partial Public Class ScheduledLogFile

    Public Enum SaveLogFileTypeEnum
        ''' <summary>One line of settings a log item (ItemType=…) an item, the serial log kind GetLogFileType knows</summary>
        Standard
    End Enum

    ''' <summary>
    ''' Writes the items to fileName in the given kind; False (the reason traced) when the file
    ''' cannot be written.
    ''' </summary>
    Public Shared Function SaveLogItems(fileName As String, items As IEnumerable(Of LogItem), fileType As SaveLogFileTypeEnum) As Boolean
        If fileName = "" OrElse items Is Nothing Then Return False
        Try
            Select Case fileType
                Case SaveLogFileTypeEnum.Standard
                    File.WriteAllLines(fileName, items.Select(Function(i) DbCoreShared.GetLogItemsLegacySerialisation(New List(Of LogItem) From {i})))
            End Select
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"saving the Log items to '{fileName}'", ex, True)
            Return False
        End Try
    End Function

End Class
