''' <summary>
''' Pairs one attribute kind from AttributesTypeEnum with a description text. Every enum member has
''' an explicit number, so stored numbers keep their meaning only while these assignments stay
''' unchanged; Tag sits apart at 99. The parameterless constructor leaves AttributeType at 0, which
''' is not a named member, and Description at Nothing, to be filled in through the properties.
''' </summary>
Public Class AttributeTypeInfo

    Public Enum AttributesTypeEnum
        Category = 1
        Type = 2
        Gender = 3
        Era = 4
        Tag = 99
        ' Attribute kinds the database and views name: numbered from 5 in alphabetical order.
        All = 5
        Artists = 6
        ArtistsOne = 7
        AttCategory = 8
        Attribute1 = 9
        Attribute2 = 10
        Attribute3 = 11
        Categories = 12
        CategoryList = 13
        ComplexScheduler = 14
        Custom = 15
        EmotionTags = 16
        Episode = 17
        Eras = 18
        EventTags = 19
        FemaleGroup = 20
        Format = 21
        Genre = 22
        Genres = 23
        Legacy = 24
        LinkCategory = 25
        MediaType = 26
        Mood = 27
        Music = 28
        None = 29
        Playlist = 30
        Presenters = 31
        RegularAttributes = 32
        Season = 33
        SongCategory = 34
        Station = 35
        StationGenre = 36
        StationLevel = 37
        Style = 38
        StyleTags = 39
        Supertag = 40
        Tags = 41
        TimeSlot = 42
        Topic = 43
        Type1 = 44
        Type2 = 45
        Type3 = 46
        TypeId = 47
    End Enum

    Public Property AttributeType As AttributesTypeEnum
    Public Property Description As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal type As AttributesTypeEnum, ByVal description As String)
        Me.AttributeType = type
        Me.Description = description
    End Sub

End Class
