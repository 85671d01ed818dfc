Imports System.ComponentModel

Namespace PlayHistory

    ''' <summary>
    ''' A copyright report layout read from an XML template under the Reports\Copyright\Templates
    ''' folder (see PlayHistoryShared.ReadAvailableCopyrightReportFormats).
    ''' </summary>
    <DebuggerDisplay("{Name} ({Columns.Count} columns)")>
    Public Class CopyrightReportFormat
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property Name As String = ""
        Public Property Filename As String
        ''' <summary>
        ''' The appVersion the template was written for, when it gives one.
        ''' </summary>
        Public Property VersionString As String
        ''' <summary>
        ''' One row per media item (all its plays) instead of one row per play.
        ''' </summary>
        Public Property CollateResults As Boolean
        Public Property CsvExportSeparator As String = ","
        Public Property IncludePreview As Boolean
        ''' <summary>
        ''' In position order.
        ''' </summary>
        Public ReadOnly Property Columns As New List(Of CopyrightReportColumn)

    End Class

    ''' <summary>
    ''' One column of a copyright report: where its value comes from (FieldSource: playlog,
    ''' mediaitem, mediaitem.copyright, mediaitem.customfields, mediaitem.artists, other) and how it
    ''' is shown.
    ''' </summary>
    <DebuggerDisplay("{Position} {Title} = {FieldSource}.{FieldName}")>
    Public Class CopyrightReportColumn
        Public Property Key As String
        Public Property Title As String
        Public Property Position As Integer
        Public Property Width As Integer
        Public Property FieldSource As String
        Public Property FieldName As String
        ''' <summary>
        ''' A .NET format for dates and times ("0" gives a time as whole seconds, "yyyyq" a year and
        ''' quarter); for an "other"/"literal" column the text itself.
        ''' </summary>
        Public Property FieldFormat As String
    End Class

End Namespace
