Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Threading
Imports System.Windows

Namespace SmartInfo

	Partial Public Class SmartInfoEngine

		''' <summary>
		''' Asynchronously begin display of the information for a newly-selected audio item. 
		''' This "foreground" operation is lengthy or high priority, so completes before marshaling to the UI thread.
		''' </summary>
		Public Overridable Async Function ReadMediaItemInfoAsync(item As MediaItem, downloadItemInformation As Boolean, silentMode As Boolean) As Task(Of SmartInfoItem)
			DebugEnterOverridable()

			If item Is Nothing Then
				DebugExit(DebugOptions.QuietExit, "No Item")
				Return Nothing
			End If
			DebugInfo(ParameterInfo(item))

			If _Settings Is Nothing Then
				DebugExit(DebugOptions.QuietExit, "No Settings")
				Return Nothing
			End If

			Dim delayedDisplayCancel As New CancellationTokenSource

			Dim itemInfo As New SmartInfoItem(item, downloadItemInformation)

			' Awaited on the UI thread so the old display is cleared before the new details are
			' gathered.
			Await Application.Current.Dispatcher.InvokeAsync(AddressOf ClearDisplay)

			' Cancellation and any other failure both yield Nothing, and the exit trace runs on
			' every path.
			Try
				Return Await DisplayMediaItemInternalAsync(itemInfo, item, True, delayedDisplayCancel.Token, silentMode)
			Catch ex As OperationCanceledException
				Return Nothing
			Catch ex As Exception
				Return Nothing
			Finally
				DebugExitOverridable()
			End Try
		End Function

		''' <summary>
		''' Asynchronously begin display of the information for a newly-selected audio item. 
		''' If not preceded by a call to SelectMediaItem, this "foreground" operation is lengthy or high priority, so completes before marshaling to the UI thread.
		''' </summary>
		Protected Overridable Async Function DisplayMediaItemInternalAsync(itemInfo As SmartInfoItem, item As MediaItem, displayImmediately As Boolean, ct As CancellationToken, silentMode As Boolean) As Task(Of SmartInfoItem)
			DebugEnterHighFrequencyFunction()

			If itemInfo Is Nothing Then
				DebugExitHighFrequencyFunction(DebugOptions.QuietExit, "No itemInfo suppled")
				Return Nothing
			End If

			If Not displayImmediately Then
				' Only cancellation ends the method here; any other delay failure is ignored and
				' processing continues.
				Try
					' Not mandatory: might short-circuit if another track is selected soon after

					Await Task.Delay(750, ct)
				Catch OCEx As OperationCanceledException
					DebugExitHighFrequencyFunction(DebugOptions.QuietExit, "Cancel requested during delay")
					Throw
				Catch ex As Exception
					' do nothing
				End Try
			End If

			If MyriadDatabaseBasic Is Nothing OrElse MyriadDatabaseBasic.MediaBasic Is Nothing Then
				DebugExitHighFrequencyFunction(DebugOptions.QuietExit, "No MyriadDatabase object")
				Return Nothing
			End If

			If ct.IsCancellationRequested Then
				DebugExitHighFrequencyFunction(DebugOptions.QuietExit, "Cancel requested")

				ct.ThrowIfCancellationRequested()
			End If

			Dim iLevel As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.FullNotes

			' FullNotes is always requested; FullAttributes, Copyright and FirstReleaseYear are added
			' only when item.InformationLevel lacks them, so levels already loaded are not read again.
			If ((item.InformationLevel And MediaItem.AdditionalInfoEnum.FullAttributes) = MediaItem.AdditionalInfoEnum.None) Then iLevel = iLevel Or MediaItem.AdditionalInfoEnum.FullAttributes
			If ((item.InformationLevel And MediaItem.AdditionalInfoEnum.Copyright) = MediaItem.AdditionalInfoEnum.None) Then iLevel = iLevel Or MediaItem.AdditionalInfoEnum.Copyright
			If ((item.InformationLevel And MediaItem.AdditionalInfoEnum.FirstReleaseYear) = MediaItem.AdditionalInfoEnum.None) Then iLevel = iLevel Or MediaItem.AdditionalInfoEnum.FirstReleaseYear

			If (iLevel <> MediaItem.AdditionalInfoEnum.None) Then
				Dim moreItemInfo As MediaItem = _MyriadDatabaseBasic.MediaBasic.ReadItem(item.MediaId, _AttributesStationId, iLevel, True, silentMode)
				' If the read returns Nothing, itemInfo keeps only what its constructor set.
				If moreItemInfo IsNot Nothing Then itemInfo.FillFromMediaItem(moreItemInfo, True, _DownloadItemInformation)
			Else
				itemInfo.FillFromMediaItem(item, True, _DownloadItemInformation)
			End If

			' Runs after filling, so it resolves whichever notes were loaded.
			itemInfo.ResolveNoteReferences(_MyriadDatabaseBasic)

			If ct.IsCancellationRequested Then
				DebugExitHighFrequencyFunction(DebugOptions.QuietExit, "Cancel requested")

				ct.ThrowIfCancellationRequested()
			End If

			' A failure here leaves ItemNotesInfoLevel unchanged, and processing continues to the
			' internet lookup.
			Try
				Await FillBasicDatabaseInfoAsync(itemInfo, ct)

				itemInfo.ItemNotesInfoLevel = If(itemInfo.HasItemNotes, SmartInfoItem.InformationLevelEnum.INTERNET, SmartInfoItem.InformationLevelEnum.LOCAL)
			Catch OCEx As OperationCanceledException
				DebugExitHighFrequencyFunction(DebugOptions.QuietExit, "Cancel requested in FillBasicDatabaseInfoAsync")
				Throw
			Catch ex As Exception
				' do nothing
			End Try

			' Other failures are ignored so that the database details gathered so far are still
			' returned; only cancellation propagates.
			Try
				Await ReadInfoFromInternetAsync(itemInfo, ct, silentMode)
			Catch OCEx As OperationCanceledException
				DebugExitHighFrequencyFunction(DebugOptions.QuietExit, "Cancel requested in ReadInfoFromInternetAsync")
				Throw
			Catch ex As Exception
				' do nothing
			End Try

			DebugExitHighFrequencyFunction(DebugOptions.QuietExit, "Success")

			Return itemInfo
		End Function

	End Class

End Namespace
