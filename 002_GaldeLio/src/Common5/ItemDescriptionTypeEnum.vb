Namespace Common5
    ''' <summary>
    ''' Which of the four forms of an item type or ending name to give: 0 the shortest ("Ad",
    ''' "SF"), 1 the usual one ("Advert", "Slow"), 2 the full text ("Advert break", "Slow Fade"),
    ''' 3 the camel-case form that files and XML store ("advert", "slowFade"). The other names are
    ''' the uses that take each form.
    ''' </summary>
    Public Enum ItemDescriptionTypeEnum
        Abbrev = 0
        Abbreviation = Abbrev
        EndTime = Abbrev
        Normal = 1
        Type = Normal
        Category = Normal
        ArchiveCategory = Normal
        Full = 2
        Text = Full
        TypeName = Full
        Xml = 3
        FileLookup = Xml
    End Enum
End Namespace
