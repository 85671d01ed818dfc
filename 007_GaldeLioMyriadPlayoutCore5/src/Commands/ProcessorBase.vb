Imports System.Threading.Tasks
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Commands

''' <summary>
''' Runs command text (one command a line, "Area.Verb(parameters)") through an executioner the
''' program supplies. The program that hosts the playout engine derives its processor from this
''' class and hands it to the QAE.
''' </summary>
Public MustInherit Class ProcessorBase

#Region " Enums "

    ''' <summary>What asked for the command</summary>
    Public Enum CommandSourceEnum
        Unknown = 0
        User = 1
        QAE = 2
        Hardware = 3
        Remote = 4
        Favourite = 5
    End Enum

#End Region

#Region " Public Methods "

    ''' <summary>Performs the command text of a command media item</summary>
    ''' <returns>The executioner, completed or still running; Nothing when there is no command text</returns>
    Public Function PerformMediaItemCommand(mediaItem As MediaItem, source As CommandSourceEnum, sourceReference As Integer) As ExecutionerBase
        If mediaItem Is Nothing OrElse String.IsNullOrWhiteSpace(mediaItem.CommandText) Then
            ___BRDebug.Append("PerformMediaItemCommand: no command text", DebugMode.Normal, DebugIndent.None)
            Return Nothing
        End If
        Return PerformCommand(mediaItem.CommandText, mediaItem.SimpleTitle(True), source, sourceReference)
    End Function

    ''' <summary>
    ''' Starts the command text on a new executioner and returns it; its Status is Completed, with
    ''' its Result set, once the text has run.
    ''' </summary>
    Public Function PerformCommand(commandText As String, commandCaption As String, source As CommandSourceEnum, sourceReference As Integer) As ExecutionerBase
        Dim executioner As ExecutionerBase = CreateExecutioner()
        executioner.Status = ExecutionerBase.StatusEnum.Running
        Task.Run(Sub()
                     Try
                         executioner.Result = executioner.PerformCommandInternal(commandText, commandCaption, source, sourceReference, True)
                     Catch ex As Exception
                         executioner.Result = New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
                     End Try
                     executioner.Status = ExecutionerBase.StatusEnum.Completed
                 End Sub)
        Return executioner
    End Function

    ''' <summary>A new executioner whose Processor is this processor</summary>
    Protected MustOverride Function CreateExecutioner() As ExecutionerBase

#End Region

End Class

End Namespace
