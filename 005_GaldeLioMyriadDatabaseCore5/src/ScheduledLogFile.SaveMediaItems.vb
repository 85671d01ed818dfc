Imports System.IO
Imports System.Text
Imports GaldeLio.Common5

Partial Public Class ScheduledLogFile

    ''' <summary>
    ''' Writes the media items to a list file that LoadFileAsync reads back: a .csv file as a
    ''' MediaId and Title table, any other file (a .cls media list) as one media id a line. A pause
    ''' is written as media id -2 in a table and as &lt;PAUSE&gt; in a list. Returns False when the
    ''' file cannot be written.
    ''' </summary>
    Public Function SaveMediaItemsToFile(fileName As String, silentMode As Boolean) As Boolean
        Dim isCsv = String.Equals(Path.GetExtension(fileName), ".csv", StringComparison.OrdinalIgnoreCase)
        Dim text As New StringBuilder
        If isCsv Then text.AppendLine("MediaId,Title")
        For Each mediaItem In _MediaItems
            If isCsv Then
                text.AppendLine($"{mediaItem.MediaId},""{If(mediaItem.ItemTitle, "").Replace("""", """""")}""")
            Else
                text.AppendLine(If(mediaItem.MediaId < 0, "<PAUSE>", mediaItem.MediaId.ToString()))
            End If
        Next
        Try
            File.WriteAllText(fileName, text.ToString(), If(isCsv, Encoding.UTF8, Encoding.Default))
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"saving the list to the file {fileName}", ex, silentMode)
            Return False
        End Try
    End Function

End Class
