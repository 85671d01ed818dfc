' Holds the data passed with task events: an empty abstract base for task parameters, event
' arguments carrying a list of tasks, and data-contract event arguments carrying a task status and
' an optional exception.
Imports System.Runtime.Serialization

Namespace MyriadTasks

#Region " Interfaces "

#End Region

#Region " Classes "

    Public MustInherit Class MyriadTaskParamsBase

    End Class

    Public Class MyriadTaskEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The list is created with the object, so both constructors start from an empty list.
        ''' </summary>
        Public Property Tasks As New List(Of MyriadTaskBase)

        Public Sub New()

        End Sub

        Public Sub New(ByVal theTasks As IEnumerable(Of MyriadTaskBase))
            ' AddRange throws if theTasks is Nothing.
            Me.Tasks.AddRange(theTasks)
        End Sub
    End Class

    <DataContract>
    Public Class MyriadTaskStatusEventArgs
        Inherits EventArgs

        <DataMember>
        Public Status As MyriadTaskBase.TaskStatusEnum

        ''' <summary>
        ''' When Exception is Nothing it is left out of the serialized output.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        Public Exception As Exception

        Public Sub New()

        End Sub

        Public Sub New(ByVal newStatus As MyriadTaskBase.TaskStatusEnum)
            Me.Status = newStatus
        End Sub
    End Class

#End Region

#Region " Enums "

#End Region

End Namespace
