Imports System.Globalization
Imports System.Threading

' What the clean-up of expired and recycled media keeps between runs.
Partial Public Class MyriadMedia

    ''' <summary>Lets one deletion of expired media run at a time.</summary>
    Private ReadOnly _DeleteExpiredMediaSemaphore As New SemaphoreSlim(1, 1)

    ''' <summary>
    ''' The UTC time a recycle folder is named after (as GetMediaItemRecyclePath names it,
    ''' "yyyy-MM-ddTHH-mm-ssZ"); Date.MinValue when the name is not such a time.
    ''' </summary>
    Private Shared Function ParseDate(folderName As String) As Date
        Dim result As Date
        If Date.TryParseExact(folderName, "yyyy-MM-ddTHH-mm-ssK", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, result) Then Return result
        Return Date.MinValue
    End Function

End Class
