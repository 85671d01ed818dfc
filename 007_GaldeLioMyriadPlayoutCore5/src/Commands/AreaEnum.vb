' Names the areas that commands belong to. The StringEnumConverter attribute makes JSON write and
' read these values as member names instead of numbers.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Namespace Commands

    <JsonConverter(GetType(StringEnumConverter))>
    Public Enum AreaEnum
        ''' <summary>
        ''' Unknown comes first, so it takes zero and is what an unset field holds.
        ''' </summary>
        Unknown
        Commands
        Media
        Favourites
        Station
        PadView
        Log
        LogView
        SegEditView
        MediaItemInfoView
        Qae
        Players
        Recorders
        Hardware
        OnAir
        Splits
        External
        Remote
        System
        Layouts
        Number
    End Enum

End Namespace
