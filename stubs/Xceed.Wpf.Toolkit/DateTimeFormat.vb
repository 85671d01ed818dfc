' Stand-in for the Xceed Extended WPF Toolkit's DateTimeFormat (not served on NuGet): how a picker
' shows its value.
Namespace Xceed.Wpf.Toolkit

    Public Enum DateTimeFormat
        ShortTime
        LongTime
        Custom
    End Enum

End Namespace
