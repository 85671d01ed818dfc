' Declares the callbacks the database core makes into the hosting application: borrowing, showing
' and releasing a docked progress bar, quick-playing or cueing a media item, setting up and
' tearing down view tiles, editing items and opening report items. The ProgressClass returned by
' RequestDockedProgressBar is the type that DisplayDockedProgressBar and ReleaseDockedProgressBar
' take back.
Option Explicit On
Option Strict On

Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Reports

Public Interface IAppCallback

    Function RequestDockedProgressBar(sender As Object, style As RequestProgressBarStyleEnum) As ProgressClass

    Sub DisplayDockedProgressBar(sender As Object, progress As ProgressClass)

    Sub ReleaseDockedProgressBar(sender As Object, progress As ProgressClass)

    Function QuickPlayMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer)

    Function QuickCueMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer)

    Sub SetupViewTile(newTile As IViewTile, databaseBase As MyriadDatabaseBase, stationId As Integer)
    Sub TeardownViewTile(viewTile As IViewTile)

    Sub EditItem(sender As Object, editArgs As IViewTileEditable.EditItemEventArgs)

    ReadOnly Property OpenReportItemDelegate As OpenReportItemMethod

    Enum RequestProgressBarStyleEnum
        MultiLine = 1
        ' The names the playout's code (007) gives these values, and the values only it uses.
        Bar = 2
        MainLogDisplay = 64
    End Enum

    Delegate Sub OpenReportItemMethod(sender As Object, e As OpenReportItemEventArgs)

    ''' <summary>
    ''' Carries the single report item that an OpenReportItemMethod handler is asked to open.
    ''' </summary>
    Class OpenReportItemEventArgs
        Inherits EventArgs

        Public Item As ReportItem

    End Class

End Interface
