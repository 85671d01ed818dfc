Imports System.ComponentModel

''' <summary>
''' A kind of note that media and log items carry, with the description the database keeps for
''' it (table NoteTypes, one row per NotesTypeEnum value).
''' </summary>
Public Class NoteType

    ''' <summary>
    ''' Stored by number in the database, so numbers must not be reassigned.
    ''' </summary>
    Public Enum NotesTypeEnum
        <Description("General")> General = 0
        <Description("Presenter")> Presenter = 1
        <Description("Technical")> Technical = 2
        <Description("Web")> Web = 3
        <Description("Song details")> SongDetails = 4
        <Description("Transcribed text")> TextNotes = 5
        <Description("DAB scripts")> DabScripts = 6
        <Description("Digital radio")> DigitalRadio = 7
        <Description("Social media (short)")> SocialMediaShort = 8
        <Description("Alert")> Alert = 9
        <Description("Item description")> ItemDescriptionNote = 10
        <Description("Public note")> Note_PublicNote = 11
        <Description("Notes")> Notes = 12
    End Enum

    Public Sub New()
    End Sub

    Public Sub New(noteType As NotesTypeEnum, description As String)
        Me.NoteType = noteType
        Me.Description = description
    End Sub

    Public Property NoteType As NotesTypeEnum
    Public Property Description As String

    Public Overrides Function ToString() As String
        Return If(String.IsNullOrWhiteSpace(Description), NoteType.ToString, Description)
    End Function

End Class
