Imports GaldeLio.MyriadCore5.Connections.Responses


Namespace MyriadTasks
	''' <summary>
	''' Tasks are keyed by Guid for lookup, cancel and remove. One contact reference may match
	''' several tasks.
	''' </summary>
	Public Interface IMyriadTaskManager
		Event TaskAdded(sender As Object, e As MyriadTaskEventArgs)
		Event TasksRemoved(sender As Object, e As MyriadTaskEventArgs)

		Event TaskProgress(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)

		Function GetRunningTasksCount() As Integer

		''' <summary>
		''' These take a task as sender, so they can handle task status and progress events.
		''' </summary>
		Sub TaskStatusChanged(sender As MyriadTaskBase, e As GaldeLio.MyriadDatabaseCore5.MyriadTasks.MyriadTaskStatusEventArgs)
		Sub TaskProgressChanged(sender As MyriadTaskBase, e As System.ComponentModel.ProgressChangedEventArgs)

		Sub Shutdown()

		Function AddNewTaskAsync(myriadTask As MyriadTaskBase) As Task(Of BooleanResult)

		Function CancelTaskAsync(taskGuid As Guid) As Task(Of BooleanResult)

		''' <summary>
		''' Removes a single MyriadTask from the main collection of tasks (will try to cancel the task first)
		''' </summary>
		''' <param name="taskGuid"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Function RemoveTaskAsync(taskGuid As Guid) As Task(Of BooleanResult)

		Function GetTaskByGuid(taskGuid As Guid) As MyriadTaskBase
		''' <summary>
		''' Returns a list because several tasks can share a contact reference.
		''' </summary>
		Function GetTasksByContactReference(contactReference As Integer) As List(Of MyriadTaskBase)

		Function GetAllTasks() As List(Of MyriadTaskBase)

		''' <summary>
		''' T must derive from MyriadTaskBase, and the result is typed as T.
		''' </summary>
		Function GetAllTasksOfType(Of T As MyriadTaskBase)() As List(Of T)


		''' <summary>
		''' Removes all finished Tasks (Successful, Cancelled or Failed) from the collection
		''' </summary>
		''' <returns></returns>
		Function RemoveAllFinishedTasks() As Boolean

		''' <summary>
		''' This will mop-up and dispose of all old finished Tasks
		''' </summary>
		Sub Sweepup()

	End Interface
End Namespace
