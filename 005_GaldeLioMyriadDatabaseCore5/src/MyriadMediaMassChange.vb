' Applies one set of mass-change settings to many media items, one item at a time, and returns how
' many items were written back successfully. Each item is re-read from the database with the
' detail sections that the chosen changes need, edited in memory, then written with a flag set
' that tells the write which sections to include. Items that are or become adverts also have their
' advert lines read, adjusted and written separately once the item write has been attempted.
' Failures for a single item show a Yes/No message box, so the user decides whether the run
' carries on.
Imports System.ComponentModel
Imports System.Threading.Tasks
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Partial Public Class MyriadMedia
  Implements IMedia, INotifyPropertyChanged

  Public Async Function MassChangeMediaAsync(mediaItems As IEnumerable(Of MediaItem),
                                             attributesStationId As Integer, params As MassChangeMediaParams,
                                             Optional progress As ProgressClass = Nothing) As Task(Of Integer)

    ' Both checks run before debug entry is logged, so these exceptions reach the caller without a
    ' matching enter/exit pair.
    If mediaItems Is Nothing OrElse mediaItems.Count = 0 Then Throw New InvalidOperationException("No Media Items were selected.")
    If params Is Nothing OrElse params.HasAnyChanges = False Then Throw New InvalidOperationException("No Mass Change parameters were supplied, so there were no changes to make.")

    ' Paired with ExitMethod2 in the outer Finally, so every path after this point logs the exit.
    ___BRDebug.EnterMethod2(DebugMode.Normal, "")

    ' This changes the caller's params object: if the target item type cannot be scheduled, both
    ' scheduling options are switched off for the whole run.
    If params.IsItemTypeSchedulable = False Then
      params.UseAllowScheduling = False
      params.UseApplyHourRestrictionsPreset = False
    End If

    Try
      ' Registers one action for the whole run; per-item progress is reported through the caption
      ' and percentage below.
      If progress IsNot Nothing Then progress.AddAction()

      Dim hourRestrictions As Dictionary(Of Integer, DayHourRestriction) = Nothing
      ' Adverts are excluded here because their preset is parsed differently, into a week
      ' assignment, further down.
      If params.UseApplyHourRestrictionsPreset AndAlso params.SelectedHourRestrictionPreset IsNot Nothing AndAlso params.ItemType <> MediaItemTypes.Advert Then
        Try
          ' Any parse failure is swallowed by the catch below, which leaves hourRestrictions as
          ' Nothing and skips the hour-restriction change for every item.
          Dim item As List(Of DayHourRestriction) = JsonConvert.DeserializeObject(Of List(Of DayHourRestriction))(params.SelectedHourRestrictionPreset.PresetSettings)
          If item IsNot Nothing Then
            Dim newHourRestrictions As New Dictionary(Of Integer, DayHourRestriction)
            For Each hourInfo As DayHourRestriction In item
              ' Duplicate days keep the first entry; later entries with the same DayOfWeek are
              ' ignored.
              If newHourRestrictions.ContainsKey(hourInfo.DayOfWeek) = False Then newHourRestrictions.Add(hourInfo.DayOfWeek, hourInfo)
            Next

            ' The preset is used only if it covers exactly seven distinct days; for example, a
            ' preset listing six days is discarded.
            If newHourRestrictions.Count = 7 Then hourRestrictions = newHourRestrictions
          End If
        Catch ex As Exception
          'Ignore errors and don't use the Hour Restrictions
        End Try
      End If

      Dim numChanged As Integer = 0
      Dim processedCount As Integer = 0
      For Each sourceItem As MediaItem In mediaItems
        processedCount += 1

        Try
          If progress IsNot Nothing Then
            progress.CurrentActionCaption = $"Updating Media Item {sourceItem.MediaId}..."
            ' The "/" operator gives a Double, so the 3rd of 4 items reports 75.
            progress.CurrentActionProgress = (processedCount / mediaItems.Count) * 100
          End If

          ' Built for each item, and used both for the read and later for the write, where it
          ' selects which sections are saved.
          Dim getFlags As MediaItem.AdditionalInfoEnum = MediaItem.AdditionalInfoEnum.FullAttributes Or
                                                         MediaItem.AdditionalInfoEnum.CustomFields

          If params.UseAlbumTitle Then getFlags = getFlags Or MediaItem.AdditionalInfoEnum.Album

          'Do we want to change any further Attributes ?
          If params.UseCategory Or
             params.UseSecondaryCategory Or
             params.UseType Or
             params.UseGender Or
             params.UseEra Or
             params.TagsMode <> MassChangeMediaParams.TagsModeEnum.None Then
            getFlags = getFlags Or MediaItem.AdditionalInfoEnum.FullAttributes
          End If

          If params.HasNotesChanges Then getFlags = getFlags Or MediaItem.AdditionalInfoEnum.FullNotes

          If params.HasCopyrightChanges Then getFlags = getFlags Or MediaItem.AdditionalInfoEnum.Copyright

          If params.CustomFields IsNot Nothing AndAlso params.CustomFields.Count > 0 Then getFlags = getFlags Or MediaItem.AdditionalInfoEnum.CustomFields

          If params.UseAllowScheduling Or params.UseApplyHourRestrictionsPreset Then getFlags = getFlags Or MediaItem.AdditionalInfoEnum.ItemScheduling

          ' FullAttributes and ExtraFields are always requested, whatever the earlier conditions
          ' decided.
          getFlags = getFlags Or MediaItem.AdditionalInfoEnum.FullAttributes Or MediaItem.AdditionalInfoEnum.ExtraFields

          Dim item As MediaItem = _MyriadDatabase.Media.ReadItem(sourceItem.MediaId, attributesStationId, getFlags, False, True)
          If item Is Nothing Then
            ' Answering No ends the whole loop; answering Yes skips only this item.
            If MessageBox.Show($"The Media Item '{sourceItem.ItemTitle}' could not be read from the database, and therefore could not be updated.{Environment.NewLine}{Environment.NewLine}Do you want to continue ?", $"{___BRGeneral.GetApplicationTitle()} - Mass Change", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit For

            Continue For
          End If

          Dim advertInfo As Advert = Nothing
          Dim originalItemType As MediaItemTypes = item.ItemType
          ' Advert data is needed both when an advert stops being one (its lines are cleared) and
          ' when an item becomes an advert (its lines are built).
          If originalItemType = MediaItemTypes.Advert OrElse (params.UseItemType AndAlso params.ItemType = MediaItemTypes.Advert) Then
            'We need to read the Advert Information for this Item, so that we can write it later as part of the Mass Change Commit
            advertInfo = Await MyriadDatabase.AdvertsStorage.ReadAdvertAsync(item.MediaId, params.AttributesStationId, False, True)
          End If

          ' Reset for every item; it is set to an empty string only when a primary category is
          ' applied.
          item.IngestCategoryName = Nothing

          Dim p As MassChangeMediaParams = params
          If p.UseItemTitle Then item.ItemTitle = p.ItemTitle
          If p.UseRemoveArtist Then
            ' Walks backwards so that RemoveAt does not shift unvisited entries; the name match
            ' ignores case.
            For loop2 As Integer = item.Artists.Count - 1 To 0 Step -1
              If String.Compare(item.Artists(loop2).ArtistName, p.RemoveArtistName, True) = 0 Then item.Artists.RemoveAt(loop2)
            Next
          End If
          If p.UseAddArtist Then
            ' With ReplaceAll every artist is removed first; otherwise the new artist is appended
            ' to the existing ones.
            If p.AddArtistType = MassChangeMediaParams.AddArtistTypeEnum.ReplaceAll Then item.Artists.Clear()
            item.AddArtist(New ArtistInfo(0, p.AddArtistName))
          End If
          If p.UseDescription Then item.ItemDescription = p.Description
          If p.UseDisplayAs Then item.DisplayAs = p.DisplayAs
          If p.UseDisplayBy Then item.DisplayBy = p.DisplayBy

          ' Category, type, gender, era and tag changes are nested inside this block, so they take
          ' effect only when UseItemType is also set.
          If p.UseItemType Then
            If item.ItemType <> p.ItemType Then

              item.ItemType = p.ItemType
              ' A real type change drops every attribute before the new ones are applied below.
              item.ItemAttributes.Clear()
            End If

            If p.UseCategory Then
              item.SetFirstAttribute(p.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category, p.Category)
              item.IngestCategoryName = String.Empty
            End If
            ' The secondary category is stored as the Category attribute with index 2, while
            ' SetFirstAttribute handles the primary one.
            If p.UseSecondaryCategory Then item.SetAttribute(New ItemAttribute(p.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category, 2, p.SecondaryCategory))
            If p.UseType Then item.SetFirstAttribute(p.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Type, p.Type)
            If p.UseGender Then item.SetFirstAttribute(p.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Gender, p.Gender)
            If p.UseEra Then item.SetFirstAttribute(p.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Era, p.Era)

            If p.TagsMode <> MassChangeMediaParams.TagsModeEnum.None Then
              ' Only tags the user selected are touched; Add uses each tag's chosen level, while
              ' Remove matches by attribute number alone.
              For Each stationTag As SelectableStationAttribute In p.StationTags.Where(Function(t) t.IsSelected)
                Select Case p.TagsMode
                  Case MassChangeMediaParams.TagsModeEnum.Add
                    If item.AddAttribute(p.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Tag, stationTag.Attribute.AttributeNumber, stationTag.SelectedLevel) IsNot Nothing Then

                    End If
                  Case MassChangeMediaParams.TagsModeEnum.Remove
                    item.RemoveAttribute(p.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Tag, stationTag.Attribute.AttributeNumber)

                End Select
              Next
            End If
          End If

          If p.UseSetAsSweeper Then item.IsSweeper = p.SetAsSweeper
          If p.UseEndingType Then item.Ending = p.EndingType

          ' Tested after any type change above, so it reflects the item's new type.
          If item.IsItemTypeSchedulable Then
            If p.UseAllowScheduling Then
              If item.ItemScheduling IsNot Nothing Then
                Dim sch As MediaItemScheduling = item.GetScheduling(p.AttributesStationId, True)
                ' SchedulingInhibited is the inverse of AllowScheduling.
                If p.UseAllowScheduling Then sch.SchedulingInhibited = (p.AllowScheduling = False)
                If p.UseApplyHourRestrictionsPreset Then
                  If hourRestrictions IsNot Nothing Then sch.DayHourRestrictions = hourRestrictions
                End If
              End If

              ' Added after the read, so it affects only which sections the write saves.
              getFlags = getFlags Or MediaItem.AdditionalInfoEnum.ItemScheduling
            End If
          Else
            ' Non-schedulable items get an empty scheduling dictionary, and the flag makes the
            ' write include that empty set.
            item.ItemScheduling = New Dictionary(Of Integer, MediaItemScheduling)
            getFlags = getFlags Or MediaItem.AdditionalInfoEnum.ItemScheduling
          End If

          ' PurgeAll removes only notes of the selected note type, walking backwards for the same
          ' reason as the artist removal.
          If p.NoteChangeType = MassChangeMediaParams.ChangeNoteTypeEnum.PurgeAll Then
            For loopn As Integer = item.Notes.Count - 1 To 0 Step -1
              If CType(item.Notes(loopn), ItemNote).NoteType = p.NoteType.NoteType Then item.Notes.RemoveAt(loopn)
            Next
          ElseIf p.NoteChangeType = MassChangeMediaParams.ChangeNoteTypeEnum.Add Then
            For Each note As ItemNote In p.Notes
              ' This sets the type on the ItemNote objects held in params, and the same instances
              ' are then added to every item in the run.
              note.NoteType = p.NoteType.NoteType
            Next

            item.Notes.AddRange(p.Notes)
          End If

          If p.HasCopyrightChanges Then
            getFlags = getFlags Or MediaItem.AdditionalInfoEnum.Copyright Or MediaItem.AdditionalInfoEnum.CustomFields

            Dim c As MediaCopyright = item.Copyright
            If p.UseCRTitle Then c.CopyrightTitle = p.Copyright.CopyrightTitle
            If p.UseCRPerformer Then c.Performer = p.Copyright.Performer
            If p.UseCRRecordingNumber Then c.RecordingNumber = p.Copyright.RecordingNumber
            If p.UseCRRecordLabel Then c.RecordLabel = p.Copyright.RecordLabel
            If p.UseCRComposer Then c.Composer = p.Copyright.Composer
            If p.UseCRPublisher Then c.Publisher = p.Copyright.Publisher
            If p.UseCRPRS Then c.PRS = p.Copyright.PRS
            If p.UseCRCustom1 Then c.Custom1 = p.Copyright.Custom1
            If p.UseCRCustom2 Then c.Custom2 = p.Copyright.Custom2
            If p.UseCRCustom3 Then c.Custom3 = p.Copyright.Custom3
            If p.UseCRCustom4 Then c.Custom4 = p.Copyright.Custom4
            If p.UseCRISRC Then c.ISRC = p.Copyright.ISRC
            If p.UseCRLicense Then c.License = p.Copyright.License
            If p.UseCRLyricist Then c.Lyricist = p.Copyright.Lyricist
            If p.UseCRPromoter Then c.Promoter = p.Copyright.Promoter
            If p.UseCRAddress Then c.Address = p.Copyright.Address
            ' The two durations depend on their override flags rather than Use flags.
            If p.Copyright.HasMusicDurationOverride Then c.MusicDuration = p.Copyright.MusicDuration
            If p.Copyright.HasTotalDurationOverride Then c.TotalDuration = p.Copyright.TotalDuration

            item.Copyright = c
          Else
            item.Copyright = Nothing
          End If

          If p.UseTimeStretch Then
            If p.TimeStretchAllowed Then
              ' A value of 0 means time stretch is allowed; -1 means it is not.
              item.TimeStretchOption = 0
            Else
              item.TimeStretchOption = -1
            End If
          End If
          If p.UseAlbumTitle Then item.AlbumTitle = p.AlbumTitle
          If p.UseFirstReleaseYear Then item.FirstReleaseYear = p.FirstReleaseYear
          If p.UseOutCue Then item.OutCue = p.OutCue

          ' Start, end and delete dates are set in that order, and each one clamps the others, so
          ' a later setting wins. For example, a start of the 10th with an end of the 5th moves
          ' the end to the 10th.
          If p.UseStartDateTime Then
            item.StartDateTime = p.StartDateTime
            If item.StartDateTime IsNot Nothing AndAlso item.StartDateTime IsNot Nothing Then
              If item.EndDateTime < item.StartDateTime Then item.EndDateTime = item.StartDateTime
            End If

            If item.StartDateTime IsNot Nothing AndAlso
               item.DeleteDateTime IsNot Nothing AndAlso
               item.DeleteDateTime < item.StartDateTime Then
              item.DeleteDateTime = item.StartDateTime
            End If
          End If
          ' Setting the end pulls an earlier start back to it and pushes an earlier delete date
          ' forward to it.
          If p.UseEndDateTime Then
            item.EndDateTime = p.EndDateTime
            If item.EndDateTime IsNot Nothing AndAlso item.StartDateTime IsNot Nothing Then
              If item.StartDateTime > item.EndDateTime Then item.StartDateTime = item.EndDateTime
            End If

            If item.EndDateTime IsNot Nothing AndAlso item.DeleteDateTime IsNot Nothing Then
              If item.DeleteDateTime < item.EndDateTime Then item.DeleteDateTime = item.EndDateTime
            End If
          End If
          ' Setting the delete date pulls both start and end back if either is later, so neither
          ' can follow deletion.
          If p.UseDeleteDateTime Then
            item.DeleteDateTime = p.DeleteDateTime
            If item.DeleteDateTime IsNot Nothing Then
              If item.StartDateTime IsNot Nothing Then
                If item.StartDateTime > item.DeleteDateTime Then item.StartDateTime = item.DeleteDateTime
              End If
              If item.EndDateTime IsNot Nothing AndAlso item.EndDateTime > item.DeleteDateTime Then item.EndDateTime = item.DeleteDateTime
            End If
          End If

          ' CustomColours decides whether colours are touched at all; UseCustomColours then picks
          ' the supplied colours or the defaults.
          If p.CustomColours Then
            If p.UseCustomColours Then
              item.TextColor = p.TextColor
              item.BackColor = p.BackColor
            Else
              item.TextColor = MediaItem.DefaultTextColor
              item.BackColor = MediaItem.DefaultBackColor
            End If
          End If

          If p.CustomFields IsNot Nothing Then
          For Each field As MassChangeCustomField In p.CustomFields
            If field.IsEnabled Then
              ' Each enabled field is inserted or overwritten, keyed by its field type as an
              ' integer.
              If item.CustomFields.ContainsKey(CInt(field.FieldType.FieldType)) Then
                item.CustomFields(CInt(field.FieldType.FieldType)) = field.Value
              Else
                item.CustomFields.Add(CInt(field.FieldType.FieldType), field.Value)
              End If
            End If
          Next
          End If

          ' Only the alias is cleared; params is still used for the advert handling below.
          p = Nothing

          Dim writeFlags As WriteMediaItemFlags = WriteMediaItemFlags.None
          ' Whether metadata is also written into the media file depends on a database setting,
          ' not on the mass-change params.
          If _MyriadDatabase.DatabaseSettings.Media.WriteMetadateOnMassChange Then writeFlags = writeFlags Or WriteMediaItemFlags.WriteMetadataToFile

          ' numChanged counts only successful item writes; after a failed write that the user
          ' continues past, advert processing still runs for this item.
          If _MyriadDatabase.Media.WriteItem(item, getFlags, writeFlags) = False Then
            If MessageBox.Show($"There was a problem updating the Media Item '{sourceItem.ItemTitle}'.{Environment.NewLine}{Environment.NewLine}Do you want to continue ?", $"{___BRGeneral.GetApplicationTitle()} - Mass Change", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit For
          Else
            numChanged += 1
          End If

          Dim needAdvertUpdate As Boolean = False

          ' An advert changed to another type has its lines cleared, provided its advert data was
          ' read.
          If originalItemType = MediaItemTypes.Advert AndAlso params.UseItemType AndAlso params.ItemType <> MediaItemTypes.Advert Then
            If advertInfo IsNot Nothing Then
              needAdvertUpdate = True
              advertInfo.Lines.Clear()
            End If
          ElseIf params.UseItemType AndAlso params.ItemType = MediaItemTypes.Advert Then
            'Need to handle the changes to the Advert Lines
            If params.UseAllowScheduling Then
              If params.AllowScheduling Then
                If advertInfo.Lines.Count = 0 Then
                  advertInfo.Lines.Add(New AdvertLine)
                  needAdvertUpdate = True
                End If

                If params.UseAdvertStartDateTime OrElse params.UseAdvertEndDateTime Then
                  For Each advertLine As AdvertLine In advertInfo.Lines
                    ' Advert line dates are stored in UTC, so the supplied local times are
                    ' converted.
                    If params.UseAdvertStartDateTime Then advertLine.StartDateUtc = params.AdvertStartDateTime.Value.ToUniversalTime
                    If params.UseAdvertEndDateTime Then advertLine.EndDateUtc = params.AdvertEndDateTime.Value.ToUniversalTime
                  Next

                  needAdvertUpdate = True
                End If
              Else
                If advertInfo.Lines.Count > 0 Then
                  advertInfo.Lines.Clear()
                  needAdvertUpdate = True
                End If
              End If
            End If

            ' The same preset JSON is read here as an advert week assignment, and there is no
            ' inner catch, so a parse error falls to the per-item handler.
            If params.UseApplyHourRestrictionsPreset AndAlso params.SelectedHourRestrictionPreset IsNot Nothing Then
              'Process the Hour Restriction Presets
              Dim item2 As AdvertLineWeekAssignment = JsonConvert.DeserializeObject(Of AdvertLineWeekAssignment)(params.SelectedHourRestrictionPreset.PresetSettings)
              If item2 IsNot Nothing Then
                ' Ensures every day exists before the First lookup below, which would throw if a
                ' day were missing.
                item2.CheckDaysAllExist()
                If advertInfo.Lines.Count = 0 Then advertInfo.Lines.Add(New AdvertLine)

                ' Only the first advert line's week assignment receives the preset.
                Dim template As AdvertLineWeekAssignment = advertInfo.Lines.First.Settings.WeekAssignment

                For Each day As AdvertLineDayAssignment In template.Days
                  Dim dayAssignment As AdvertLineDayAssignment = item2.Days.Where(Function(a As AdvertLineDayAssignment) a.DayOfWeek = day.DayOfWeek).First

                  day.ARangeRequiredPlays = dayAssignment.ARangeRequiredPlays
                  day.BRangeRequiredPlays = dayAssignment.BRangeRequiredPlays
                  day.CRangeRequiredPlays = dayAssignment.CRangeRequiredPlays
                  day.DRangeRequiredPlays = dayAssignment.DRangeRequiredPlays

                  ' Copies required plays for all 24 hours of each day.
                  For loop4 As Integer = 0 To 23
                    day.Hours(loop4).RequiredPlays = dayAssignment.Hours(loop4).RequiredPlays
                  Next
                Next

                needAdvertUpdate = True
              End If
            End If
          End If

          If needAdvertUpdate Then
            ' The advert lines are written after the media item, using the item that may have been
            ' updated.
            If Await MyriadDatabase.AdvertsStorage.WriteAdvertLinesAsync(item, advertInfo.Lines, True) = False Then
              If MessageBox.Show($"There was a problem updating the Advert information for Media Item '{sourceItem.ItemTitle}'.{Environment.NewLine}{Environment.NewLine}Do you want to continue ?", $"{___BRGeneral.GetApplicationTitle()} - Mass Change", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit For

            End If
          End If
        Catch ex As Exception
          ' Any error for one item is logged and shown with its message; No ends the loop, and the
          ' count so far is still returned.
          ___BRDebug.AppendException2(ex)

          If MessageBox.Show($"There was a problem updating the Media Item '{sourceItem.ItemTitle}' and the error's description was reported as:{Environment.NewLine}{Environment.NewLine}{ex.Message}{Environment.NewLine}{Environment.NewLine}Do you want to continue ?", $"{___BRGeneral.GetApplicationTitle()} - Mass Change", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit For

        End Try
      Next

      ' The count includes items whose item write succeeded even if their advert write failed.
      Return numChanged
    Catch ex As Exception
      ___BRDebug.AppendException2(ex)

      ' Errors outside the per-item handler are logged and rethrown with their original stack.
      Throw
    Finally
      ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Try

  End Function

End Class
