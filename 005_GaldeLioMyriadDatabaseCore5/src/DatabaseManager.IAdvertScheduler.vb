Option Explicit On
Option Strict On

Imports System.Threading.Tasks
Imports GaldeLio.Common5

Public Interface IAdvertScheduler

    ''' <summary>
    ''' Runs the advert scheduling and returns once complete.
    ''' </summary>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    ''' <remarks>This method can be resource intensive so always run asynchronously</remarks>
    Function ScheduleAdvertsAsync(silentMode As Boolean) As Task(Of Boolean)

    ''' <summary>
    ''' Progress is exposed through these two properties, not passed as a parameter to
    ''' ScheduleAdvertsAsync.
    ''' </summary>
    Property CurrentProgress As ProgressItem
    Property SingleProgress As ProgressItem

End Interface
