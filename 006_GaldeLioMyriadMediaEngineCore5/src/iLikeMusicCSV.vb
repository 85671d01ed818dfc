' Maps each row of a catalog metadata CSV file to one object through CsvHelper, where the Name
' attributes bind properties to the header text.
Imports CsvHelper.Configuration.Attributes

''' <summary>
''' CSV file scema for catalog metadata (ILikeMusic format).
''' </summary>
Public Class ILikeMusicCSV
    <Name("Album ID")>
    Public Property AlbumID As Integer

    <Name("Track No")>
    Public Property TrackNo As Integer

    <Name("Song Title")>
    Public Property SongTitle As String

    <Name("Artist Name")>
    Public Property ArtistName As String

    <Name("Composer(s)")>
    Public Property Composers As String

    <Name("Publisher(s)")>
    Public Property Publishers As String

    ''' <summary>
    ''' Label, ISRC, Duration and TrackNoB have no Name attribute, so CsvHelper matches their
    ''' columns by the property name itself.
    ''' </summary>
    Public Property Label As String

    Public Property ISRC As String

    <Name("PRS TuneCode")>
    Public Property PRSTunecode As String

    <Name("ISWC Number")>
    Public Property ISWCNumber As String

    <Name("Album Title")>
    Public Property AlbumTitle As String

    ''' <summary>
    ''' Duration is read as a Date, so a cell CsvHelper cannot convert to a date fails the row.
    ''' </summary>
    Public Property Duration As Date

    <Name("Product Artist")>
    Public Property ProductArtist As String

    Public Property TrackNoB As Integer ' don't know what this is

    <Name("Work Title")>
    Public Property WorkTitle As String

    ''' <summary>
    ''' This column is parsed as an integer, so a non-numeric cell cannot be converted, while
    ''' ProductReleaseYear keeps its cell as text.
    ''' </summary>
    <Name("Track Release Year")>
    Public Property TrackReleaseYear As Integer ' yyyy

    <Name("Product Release Year")>
    Public Property ProductReleaseYear As String ' yyyy
End Class
