Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Represents a single logged song.
''' </summary>
''' <seealso cref="LogItemViewModel"/>
Public Class ClockItemViewModel : Inherits LogItemViewModel

    ''' <summary>
    ''' _AttributesStationId is used only for Category attributes. The other attribute types take
    ''' their station id from each StationAttribute.
    ''' </summary>
    Private _AttributesStationId As Integer
    Private _StationAttributes As List(Of StationAttribute)


#Region "Create New Clock Item methods"

    ''' <summary>
    ''' Every list stays Nothing here, so the HasSelectable properties are False.
    ''' </summary>
    Sub New()
        'only used by the designer
    End Sub

    ''' <summary>
    ''' Create a new instance of a <c>ClockItemViewModel</c> object.
    ''' </summary>
    ''' <param name="attributesStationId"></param>
    ''' <param name="clockEditorMode">Turn editing controls on or off.</param>
    ''' <param name="item">The <see cref="ClockItem"/> object from which to get the data values.</param>
    ''' <param name="colorsDictionary">The <see cref="BaseBroadcastClockViewModel._ItemColors"/> property value from a <see cref="BaseBroadcastClockViewModel"/> object.</param>
    ''' <param name="stationAttributes">The <c>List</c> of <see cref="StationAttribute"/> objects.</param>
    ''' <remarks>The <paramref name="item"/> object can be a new, unsaved <see cref="ClockItem"/> object with the following exceptions:
    ''' those properties exposed read-only by the <see cref="LogItem"/> object must have values assigned to them as if they were
    ''' getting data from the data source.</remarks>
    Public Sub New(ByVal attributesStationId As Integer, ByVal clockEditorMode As Boolean, ByVal item As LogItem,
                   ByVal colorsDictionary As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass),
                   ByVal stationAttributes As List(Of StationAttribute))

        ' _AttributesStationId and _StationAttributes are assigned only after MyBase.New returns.
        ' Any overridden notification method that runs during the base constructor sees
        ' _StationAttributes as Nothing and skips the attribute lists.
        MyBase.New(clockEditorMode, item, colorsDictionary)

        _AttributesStationId = attributesStationId
        _StationAttributes = stationAttributes
        ' With Nothing for stationAttributes, the selectable lists stay Nothing, every
        ' HasSelectable property is False, and the summaries keep their initial "Any" or "None".
        If _StationAttributes IsNot Nothing Then
            ProcessItemTypeChangedNotification(ChangedNotificationTypeEnum.Initialized)
        End If
    End Sub

#End Region


#Region "Display Only - ClockLineNumber"

    Private _ClockLineNumber As Integer
    ''' <summary>
    ''' Gets or sets the line number of this item within a scheduled segment.
    ''' </summary>
    ''' <value>Numeric value corresponding to the line number.</value>
    ''' <returns>The value of the <c>ClockLine</c> column of the <c>Log</c> table.</returns>
    Public Property ClockLineNumber As Integer
        Get
            Return _ClockLineNumber
        End Get
        Set(value As Integer)
            ' The notification is raised only when the number actually changes.
            If _ClockLineNumber.Equals(value) = False Then
                _ClockLineNumber = value
                NotifyPropertyChanged("ClockLineNumber")
            End If
        End Set
    End Property

#End Region


#Region "Display Only - Duration and StartTime"

    Public ReadOnly Property StartTime() As String
        Get
            ' TimeOfDay drops the date. With the "c" format a value such as 14:03:07 prints as
            ' "14:03:07", and the result is Nothing when there is no LogItem.
            Return LogItem?.EstimatedStartDateTimeUtc.TimeOfDay.RoundUpToSecond.ToString("c")
        End Get
    End Property

    ''' <summary>
    ''' For internal use - handles PropertyChanged events for the underlying <see cref="LogItem"/> object.
    ''' </summary>
    ''' <param name="sender">The <see cref="LogItem"/> object in which the change occurred. This object is not
    ''' the same instance of the <c>LogItem</c> object as <c>LogItemViewModel.LogItem</c> returns because it is
    ''' cloned at the time the event is handled.</param>
    ''' <param name="e">A <see cref="PropertyChangedEventArgs"/> object containing the name of the property that changed.</param>
    ''' <remarks>For classes that inherit from <c>LogItemViewModel</c> and must handle events raised by the underlying
    ''' <c>LogItem</c> object, only override the <see cref="DoLogItemPropertyChangedWork"/> method. Do not override this
    ''' method unless overriding elsewhere. Overriding it here prevents the base class from handling its own events on the
    ''' same object.</remarks>
    Protected Overrides Sub DoLogItemPropertyChangedWork(ByVal sender As Object,
                                                         ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' StartTime is derived from EstimatedStartDateTimeUtc, so only that change needs
        ' forwarding here.
        Select Case e.PropertyName
            Case "EstimatedStartDateTimeUtc"
                NotifyPropertyChanged("StartTime")
        End Select
    End Sub

#End Region


#Region "ItemType"

#Region "AvailableCategories"

    ''' <summary>
    ''' For internal use - Called whenever the <see cref="MediaIdValue"/> property needs to be updated.
    ''' </summary>
    ''' <param name="reason">Represents the reason why the MediaID property has been updated. For example,
    ''' whether it was updated as a result of the control being initialized, the <see cref="LogItem"/>
    ''' object's MediaId property changing, or some other cause.</param>
    ''' <remarks>Classes that inherit from <c>LogItemViewModel</c> should override this method if they
    ''' are displaying <c>MediaId</c> in other controls or summary strings and must update them appropriately.</remarks>
    Protected Overrides Sub ProcessMediaIdChangedNotification(ByVal reason As LogItemViewModel.ChangedNotificationTypeEnum)
        ' Every HasSelectable and IsEditable property depends on MediaId, so all of them are
        ' raised before the base class runs.
        NotifyPropertyChanged("HasSelectableCategory")
        NotifyPropertyChanged("IsCategoryEditable")
        NotifyPropertyChanged("HasSelectableType")
        NotifyPropertyChanged("IsTypeEditable")
        NotifyPropertyChanged("HasSelectableEra")
        NotifyPropertyChanged("IsEraEditable")
        NotifyPropertyChanged("HasSelectableGender")
        NotifyPropertyChanged("IsGenderEditable")
        NotifyPropertyChanged("HasSelectableTag")
        NotifyPropertyChanged("IsTagEditable")

        MyBase.ProcessMediaIdChangedNotification(reason)
    End Sub

    Private Function ItemTypeHasAttributes() As Boolean
        If _LogItem Is Nothing Then Return False

        ' AD is not listed here, although ProcessItemTypeChangedNotification builds lists for it.
        ' For AD items every HasSelectable and IsEditable property is therefore False.
        Select Case _LogItem.ItemType
            Case MyriadItemTypes.Music, MyriadItemTypes.MusicLibrary, MyriadItemTypes.ExtraMusic, _
                 MyriadItemTypes.StationId, MyriadItemTypes.Promo
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private _AvailableCategories As List(Of StationAttribute)
    ''' <summary>
    ''' Contains the available categories in this item's station. These are the available
    ''' values that can be assigned to the <see cref="CategoryNumber"/> property.
    ''' </summary>
    ''' <value>A <c>List(Of StationAttribute)</c> object.</value>
    ''' <returns>If nothing is assigned then the control's property was never set or used to
    ''' retreive the available categories. In this case, the <c>CategoryNumber</c> property
    ''' remains enabled.<p/>
    ''' If assigned, then the <c>CategoryNumber</c> property is disabled.</returns>
    Public Property AvailableCategories As List(Of StationAttribute)
        Get
            Return _AvailableCategories
        End Get
        Set(ByVal value As List(Of StationAttribute))
            ' This is reference equality. Each rebuild supplies a new list and so always raises
            ' the notification. While the field is Nothing, even assigning Nothing notifies.
            If _AvailableCategories Is Nothing OrElse _AvailableCategories.Equals(value) = False Then
                _AvailableCategories = value
                NotifyPropertyChanged("AvailableCategories")
            End If
        End Set
    End Property

    Public ReadOnly Property HasSelectableCategory() As Boolean
        Get
            If ItemTypeHasAttributes() = False Then Return False

            Return _AvailableCategories IsNot Nothing AndAlso _AvailableCategories.Count >= 1
        End Get
    End Property

    Public ReadOnly Property IsCategoryEditable As Boolean
        Get
            ' Only an item with no media attached (MediaId zero or less) takes category, type,
            ' era, gender and tag choices.
            Return HasSelectableCategory AndAlso _LogItem IsNot Nothing AndAlso _LogItem.MediaId <= 0
        End Get
    End Property

    Public Overrides Property CategoryNumber As Integer
        Get
            Return MyBase.CategoryNumber
        End Get
        Set(ByVal value As Integer)
            If _LogItem?.Information Is Nothing Then Return

            'set on bed itemtypes only - spin any non-music is not meant to have Category. Stopsets normally don't need category but they may have it overridden at some point.
            Select Case _LogItem.ItemType
                ' This list includes AD, unlike ItemTypeHasAttributes. Any other item type returns
                ' before either the scheduler settings or Information(2) changes.
                Case MyriadItemTypes.Music, MyriadItemTypes.MusicLibrary, MyriadItemTypes.ExtraMusic, _
                     MyriadItemTypes.StationId, MyriadItemTypes.Promo, MyriadItemTypes.AD
                    'allow these item types to get the new category values
                Case Else
                    'all the other lesser-known itemtypes get their category value overridden by the item itself
                    Return
            End Select

            Dim thisLogItem As LogItem = _LogItem
            ' The settings are created on first use so the Remove and Set calls below always have
            ' a target.
            If thisLogItem.SchedulerSettings Is Nothing Then thisLogItem.SchedulerSettings = New LogItemSchedulerSettings()

            ' Zero or a negative value clears every scheduled Category attribute for
            ' _AttributesStationId and stores no number.
            If value <= 0 Then
                'remove scheduled clock category
                'ideally should NOT remove prevented genres like "Christmas"
                thisLogItem.SchedulerSettings.RemoveAllScheduledAttributesByType(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category)
            Else
                'set the FIRST attribute category in the LIST
                thisLogItem.SetFirstScheduledAttribute(_AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category, value)
            End If

            ' Information(2) is written only after the scheduler settings, so the two stay in
            ' step. The setter does not compare with the old value, so it always raises the
            ' notification.
            _LogItem.Information(2) = value
            NotifyPropertyChanged("CategoryNumber")
        End Set
    End Property

#End Region


#Region "MediaTypes"

#Region "AvailableTypes"

    Public ReadOnly Property HasSelectableType() As Boolean
        Get
            If ItemTypeHasAttributes() = False Then Return False

            Return _SelectableTypes IsNot Nothing AndAlso _SelectableTypes.Count >= 1
        End Get
    End Property

    Public ReadOnly Property IsTypeEditable() As Boolean
        Get
            Return HasSelectableType AndAlso _LogItem IsNot Nothing AndAlso _LogItem.MediaId <= 0
        End Get
    End Property

    Private WithEvents _SelectableTypes As List(Of SelectableStationAttribute)
    ''' <summary>
    ''' A new list replaces the stored MediaType attributes through UpdateSelectedTypesSummary
    ''' before the notifications are raised. Bindings therefore see a summary that matches the new
    ''' list.
    ''' </summary>
    Public Property SelectableTypes() As List(Of SelectableStationAttribute)
        Get
            Return _SelectableTypes
        End Get
        Set(ByVal value As List(Of SelectableStationAttribute))
            If _SelectableTypes Is Nothing OrElse _SelectableTypes.Equals(value) = False Then
                _SelectableTypes = value
                UpdateSelectedTypesSummary()

                NotifyPropertyChanged("SelectableTypes")
                NotifyPropertyChanged("HasSelectableType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used by the <see cref="SelectableTypes"/> collection to update the
    ''' <see cref="SelectedTypesSummary"/> property when an item is selected
    ''' or deselected.
    ''' </summary>
    ''' <param name="sender">Not used.</param>
    ''' <param name="newValue">Not used.</param>
    ''' <remarks>For internal use.</remarks>
    Public Sub OnSelectedTypeChangedFunction(ByVal sender As SelectableStationAttribute, ByVal newValue As Boolean)
        ' This is passed to each SelectableStationAttribute when the list is built. Every toggle
        ' rewrites the stored MediaType attributes, not just the summary text.
        UpdateSelectedTypesSummary()
    End Sub

    Private Sub UpdateSelectedTypesSummary()
        If LogItem Is Nothing Then Return

        Dim thisLogItem As LogItem = LogItem
        If thisLogItem.SchedulerSettings Is Nothing Then thisLogItem.SchedulerSettings = New LogItemSchedulerSettings()
        Dim attrColl As List(Of ItemAttribute) = thisLogItem.SchedulerSettings.ItemAttributes

        ' The old MediaType attributes are removed before the Nothing check. Assigning Nothing
        ' therefore still clears them from the item as well as showing "n/a".
        attrColl.RemoveAll(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.MediaType)

        If _SelectableTypes Is Nothing Then
            SelectedTypesSummary = "n/a"
            Return
        End If

        Dim selectedTypes = From s In _SelectableTypes Where s.IsSelected
        ' The stored position is 1-based and follows list order. selectedTypes is a deferred
        ' query, re-evaluated on every Count and index access, so the selection must not change
        ' during this loop.
        For i = 1 To selectedTypes.Count
            attrColl.Add(New ItemAttribute(selectedTypes(i - 1).Attribute.StationId,
                                           AttributeTypeInfo.AttributesTypeEnum.MediaType,
                                           i, selectedTypes(i - 1).Attribute.AttributeNumber))
        Next

        If selectedTypes.Count = 0 Then
            ' With nothing selected, an editable item shows "Any" and a read-only item shows an
            ' empty string.
            SelectedTypesSummary = If(IsTypeEditable, "Any", "")
        Else
            SelectedTypesSummary = String.Join(", ", selectedTypes.Select(Function(s) s.Attribute.Description).ToArray)
        End If
    End Sub

    Private _SelectedTypesSummary As String = "Any"
    ''' <summary>
    ''' This is read-only outside the class. It changes only through UpdateSelectedTypesSummary,
    ''' which keeps it in step with the stored attributes.
    ''' </summary>
    Public Property SelectedTypesSummary() As String
        Get
            Return _SelectedTypesSummary
        End Get
        Private Set(ByVal value As String)
            If _SelectedTypesSummary Is Nothing OrElse _SelectedTypesSummary.Equals(value) = False Then
                _SelectedTypesSummary = value
                NotifyPropertyChanged("SelectedTypesSummary")
            End If
        End Set
    End Property

#End Region

#Region "AvailableEras"

    Public ReadOnly Property HasSelectableEra() As Boolean
        Get
            If ItemTypeHasAttributes() = False Then Return False

            Return _SelectableEras IsNot Nothing AndAlso _SelectableEras.Count >= 1
        End Get
    End Property

    Public ReadOnly Property IsEraEditable() As Boolean
        Get
            Return HasSelectableEra AndAlso _LogItem IsNot Nothing AndAlso _LogItem.MediaId <= 0
        End Get
    End Property

    Private WithEvents _SelectableEras As List(Of SelectableStationAttribute)
    ''' <summary>
    ''' As with SelectableTypes, a new list rewrites the stored Era attributes before the
    ''' notifications are raised.
    ''' </summary>
    Public Property SelectableEras() As List(Of SelectableStationAttribute)
        Get
            Return _SelectableEras
        End Get
        Set(ByVal value As List(Of SelectableStationAttribute))
            If _SelectableEras Is Nothing OrElse _SelectableEras.Equals(value) = False Then
                _SelectableEras = value
                UpdateSelectedErasSummary()

                NotifyPropertyChanged("SelectableEras")
                NotifyPropertyChanged("HasSelectableEra")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used by the <see cref="SelectableEras"/> collection to update the
    ''' <see cref="SelectedErasSummary"/> property when an item is selected
    ''' or deselected.
    ''' </summary>
    ''' <param name="sender">Not used.</param>
    ''' <param name="newValue">Not used.</param>
    ''' <remarks>For internal use.</remarks>
    Public Sub OnSelectedEraChangedFunction(ByVal sender As SelectableStationAttribute, ByVal newValue As Boolean)
        UpdateSelectedErasSummary()
    End Sub

    Private Sub UpdateSelectedErasSummary()
        If LogItem Is Nothing Then Return

        Dim thisLogItem As LogItem = LogItem
        If thisLogItem.SchedulerSettings Is Nothing Then thisLogItem.SchedulerSettings = New LogItemSchedulerSettings()
        Dim attrColl As List(Of ItemAttribute) = thisLogItem.SchedulerSettings.ItemAttributes

        attrColl.RemoveAll(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Era)

        If _SelectableEras Is Nothing Then
            SelectedErasSummary = "n/a"
            Return
        End If

        Dim selectedEras = From s In _SelectableEras Where s.IsSelected
        For i = 1 To selectedEras.Count
            attrColl.Add(New ItemAttribute(selectedEras(i - 1).Attribute.StationId,
                                           AttributeTypeInfo.AttributesTypeEnum.Era,
                                           i, selectedEras(i - 1).Attribute.AttributeNumber))
        Next

        If selectedEras.Count = 0 Then
            SelectedErasSummary = If(IsEraEditable, "Any", "")
        Else
            SelectedErasSummary = String.Join(", ", selectedEras.Select(Function(s) s.Attribute.Description).ToArray)
        End If
    End Sub

    Private _SelectedErasSummary As String = "Any"
    Public Property SelectedErasSummary() As String
        Get
            Return _SelectedErasSummary
        End Get
        Private Set(ByVal value As String)
            If _SelectedErasSummary Is Nothing OrElse _SelectedErasSummary.Equals(value) = False Then
                _SelectedErasSummary = value
                NotifyPropertyChanged("SelectedErasSummary")
            End If
        End Set
    End Property

#End Region

#Region "AvailableGenders"

    Public ReadOnly Property HasSelectableGender() As Boolean
        Get
            If ItemTypeHasAttributes() = False Then Return False

            Return _SelectableGenders IsNot Nothing AndAlso _SelectableGenders.Count >= 1
        End Get
    End Property

    Public ReadOnly Property IsGenderEditable() As Boolean
        Get
            Return HasSelectableGender AndAlso _LogItem IsNot Nothing AndAlso _LogItem.MediaId <= 0
        End Get
    End Property

    Private WithEvents _SelectableGenders As List(Of SelectableStationAttribute)
    ''' <summary>
    ''' As with SelectableTypes, a new list rewrites the stored Gender attributes before the
    ''' notifications are raised.
    ''' </summary>
    Public Property SelectableGenders() As List(Of SelectableStationAttribute)
        Get
            Return _SelectableGenders
        End Get
        Set(ByVal value As List(Of SelectableStationAttribute))
            If _SelectableGenders Is Nothing OrElse _SelectableGenders.Equals(value) = False Then
                _SelectableGenders = value
                UpdateSelectedGendersSummary()

                NotifyPropertyChanged("SelectableGenders")
                NotifyPropertyChanged("HasSelectableGender")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used by the <see cref="SelectableGenders"/> collection to update the
    ''' <see cref="SelectedGendersSummary"/> property when an item is selected
    ''' or deselected.
    ''' </summary>
    ''' <param name="sender">Not used.</param>
    ''' <param name="newValue">Not used.</param>
    ''' <remarks>For internal use.</remarks>
    Public Sub OnSelectedGenderChangedFunction(ByVal sender As SelectableStationAttribute, ByVal newValue As Boolean)
        UpdateSelectedGendersSummary()
    End Sub

    Private Sub UpdateSelectedGendersSummary()
        If LogItem Is Nothing Then Return

        Dim thisLogItem As LogItem = LogItem
        If thisLogItem.SchedulerSettings Is Nothing Then thisLogItem.SchedulerSettings = New LogItemSchedulerSettings()
        Dim attrColl As List(Of ItemAttribute) = thisLogItem.SchedulerSettings.ItemAttributes

        attrColl.RemoveAll(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Gender)

        If _SelectableGenders Is Nothing Then
            SelectedGendersSummary = "n/a"
            Return
        End If

        Dim selected = From s In _SelectableGenders Where s.IsSelected
        For i = 1 To selected.Count
            attrColl.Add(New ItemAttribute(selected(i - 1).Attribute.StationId,
                                           AttributeTypeInfo.AttributesTypeEnum.Gender,
                                           i, selected(i - 1).Attribute.AttributeNumber))
        Next

        If selected.Count = 0 Then
            SelectedGendersSummary = If(IsGenderEditable, "Any", "")
        Else
            SelectedGendersSummary = String.Join(", ", selected.Select(Function(s) s.Attribute.Description).ToArray)
        End If
    End Sub

    Private _SelectedGendersSummary As String = "Any"
    Public Property SelectedGendersSummary() As String
        Get
            Return _SelectedGendersSummary
        End Get
        Private Set(ByVal value As String)
            If _SelectedGendersSummary Is Nothing OrElse _SelectedGendersSummary.Equals(value) = False Then
                _SelectedGendersSummary = value
                NotifyPropertyChanged("SelectedGendersSummary")
            End If
        End Set
    End Property

#End Region

#Region "AvailableTags"

    Public ReadOnly Property HasSelectableTag() As Boolean
        Get
            If ItemTypeHasAttributes() = False Then Return False

            Return _SelectableTags IsNot Nothing AndAlso _SelectableTags.Count >= 1
        End Get
    End Property

    Public ReadOnly Property IsTagEditable() As Boolean
        Get
            Return HasSelectableTag AndAlso _LogItem IsNot Nothing AndAlso _LogItem.MediaId <= 0
        End Get
    End Property

    Private WithEvents _SelectableTags As List(Of SelectableStationAttribute)
    ''' <summary>
    ''' As with SelectableTypes, a new list rewrites the stored EventTags attributes in
    ''' ItemAttributes before the notifications are raised.
    ''' </summary>
    Public Property SelectableTags() As List(Of SelectableStationAttribute)
        Get
            Return _SelectableTags
        End Get
        Set(ByVal value As List(Of SelectableStationAttribute))
            If _SelectableTags Is Nothing OrElse _SelectableTags.Equals(value) = False Then
                _SelectableTags = value
                UpdateSelectedTagsSummary()

                NotifyPropertyChanged("SelectableTags")
                NotifyPropertyChanged("HasSelectableTag")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used by the <see cref="SelectableTags"/> collection to update the
    ''' <see cref="SelectedTagsSummary"/> property when an item is selected
    ''' or deselected.
    ''' </summary>
    ''' <param name="sender">Not used.</param>
    ''' <param name="newValue">Not used.</param>
    ''' <remarks>For internal use.</remarks>
    Public Sub OnSelectedTagChangedFunction(ByVal sender As SelectableStationAttribute, ByVal newValue As Boolean)
        UpdateSelectedTagsSummary()
    End Sub

    Private Sub UpdateSelectedTagsSummary()
        If LogItem Is Nothing Then Return

        ' SchedulerSettings must already exist here. Unlike the type, era and gender summaries,
        ' this method does not create it.
        Dim attrColl As List(Of ItemAttribute) = LogItem.SchedulerSettings.ItemAttributes

        attrColl.RemoveAll(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.EventTags)

        If _SelectableTags Is Nothing Then
            SelectedTagsSummary = "n/a"
            Return
        End If

        Dim selectedTags = From s In _SelectableTags Where s.IsSelected
        For i = 1 To selectedTags.Count
            attrColl.Add(New ItemAttribute(selectedTags(i - 1).Attribute.StationId,
                                           AttributeTypeInfo.AttributesTypeEnum.EventTags,
                                           i, selectedTags(i - 1).Attribute.AttributeNumber))
        Next

        If selectedTags.Count = 0 Then
            SelectedTagsSummary = If(IsTagEditable, "Any", "")
        Else
            SelectedTagsSummary = String.Join(", ", selectedTags.Select(Function(s) s.Attribute.Description).ToArray)
        End If
    End Sub

    Private _SelectedTagsSummary As String = "Any"
    Public Property SelectedTagsSummary() As String
        Get
            Return _SelectedTagsSummary
        End Get
        Private Set(ByVal value As String)
            If _SelectedTagsSummary Is Nothing OrElse _SelectedTagsSummary.Equals(value) = False Then
                _SelectedTagsSummary = value
                NotifyPropertyChanged("SelectedTagsSummary")
            End If
        End Set
    End Property

    Private WithEvents _PreventedTags As List(Of SelectableStationAttribute)
    Public Property PreventedTags() As List(Of SelectableStationAttribute)
        Get
            Return _PreventedTags
        End Get
        Set(ByVal value As List(Of SelectableStationAttribute))
            If _PreventedTags Is Nothing OrElse _PreventedTags.Equals(value) = False Then
                _PreventedTags = value
                UpdatePreventedTagsSummary()
                ' No HasSelectable property is raised here. Visibility of prevented tags follows
                ' HasSelectableTag.
                NotifyPropertyChanged("PreventedTags")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used by the <see cref="PreventedTags"/> collection to update the
    ''' <see cref="PreventedTagsSummary"/> property when an item is selected
    ''' or deselected.
    ''' </summary>
    ''' <param name="sender">Not used.</param>
    ''' <param name="newValue">Not used.</param>
    ''' <remarks>For internal use.</remarks>
    Public Sub OnPreventedTagChangedFunction(ByVal sender As SelectableStationAttribute, ByVal newValue As Boolean)
        UpdatePreventedTagsSummary()
    End Sub

    Private Sub UpdatePreventedTagsSummary()
        If LogItem Is Nothing Then Return

        Dim attrColl As List(Of ItemAttribute) = LogItem.SchedulerSettings.PreventedAttributes

        ' Prevented tags share the EventTags type with wanted tags but live in
        ' PreventedAttributes. Clearing one list never touches the other.
        attrColl.RemoveAll(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.EventTags)

        If _PreventedTags Is Nothing Then
            PreventedTagsSummary = "n/a"
            Return
        End If

        Dim selectedTags = From s In _PreventedTags Where s.IsSelected
        For i = 1 To selectedTags.Count
            attrColl.Add(New ItemAttribute(selectedTags(i - 1).Attribute.StationId,
                                           AttributeTypeInfo.AttributesTypeEnum.EventTags,
                                           i, selectedTags(i - 1).Attribute.AttributeNumber))
        Next

        If selectedTags.Count = 0 Then
            ' With nothing selected, an editable item shows "None" and a read-only item shows an
            ' empty string. Editability follows the wanted tags list.
            PreventedTagsSummary = If(IsTagEditable, "None", "")
        Else
            PreventedTagsSummary = String.Join(", ", selectedTags.Select(Function(s) s.Attribute.Description).ToArray)
        End If
    End Sub

    Private _PreventedTagsSummary As String = "None"
    Public Property PreventedTagsSummary() As String
        Get
            Return _PreventedTagsSummary
        End Get
        Set(ByVal value As String)
            If _PreventedTagsSummary Is Nothing OrElse _PreventedTagsSummary.Equals(value) = False Then
                _PreventedTagsSummary = value
                NotifyPropertyChanged("PreventedTagsSummary")
            End If
        End Set
    End Property

#End Region

#End Region

#End Region


#Region "String Years"

    Public Property StartYearString As String
        Get
            ' Unset and 0 both show "<Any>", -1 shows "<Ask>", and any other value is the year
            ' itself.
            If LogItem?.SchedulerSettings?.StartYear Is Nothing Then Return "<Any>"

            Select Case CInt(LogItem?.SchedulerSettings?.StartYear)
                Case -1
                    'Ask
                    Return "<Ask>"
                Case 0
                    Return "<Any>"
                Case Else
                    Return CInt(LogItem.SchedulerSettings.StartYear)
            End Select
        End Get
        Set(value As String)
            ' LogItem and SchedulerSettings must not be Nothing here. "<Any>" and "<Ask>" always
            ' apply to both the start and end years together.
            If String.IsNullOrWhiteSpace(value) OrElse
               value.Trim.Equals("0", StringComparison.InvariantCultureIgnoreCase) OrElse
               value.Trim.Equals("<Any>", StringComparison.InvariantCultureIgnoreCase) Then
                LogItem.SchedulerSettings.StartYear = Nothing
                LogItem.SchedulerSettings.EndYear = Nothing
                NotifyPropertyChanged("EndYearString")
            ElseIf value.Equals("<Ask>", StringComparison.InvariantCultureIgnoreCase) Then
                LogItem.SchedulerSettings.StartYear = -1
                LogItem.SchedulerSettings.EndYear = -1
                NotifyPropertyChanged("EndYearString")
            Else
                ' Val reads only the leading number, so "1985" and "1985s" both give 1985, and
                ' text with no leading digits gives 0 before ToRange is applied.
                LogItem.SchedulerSettings.StartYear = CShort(ToRange(Val(value), 1900, 2099))
                ' The end year follows when it is unset, "<Ask>" (-1) or earlier than the new
                ' start. For example, start 1990 with end 1980 moves the end to 1990. The test
                ' uses the raw Val, not the stored start, so start "1850" stores 1900 and sets
                ' EndYearString to 1850. That setter then pushes the start back through this
                ' setter, and the loop ends with both years at 1900.
                If LogItem.SchedulerSettings.EndYear Is Nothing OrElse _
                   LogItem.SchedulerSettings.EndYear.Value < Val(value) Then
                    EndYearString = Val(value)
                End If
            End If
            NotifyPropertyChanged("StartYearString")
        End Set
    End Property

    Public Property EndYearString As String
        Get
            If LogItem?.SchedulerSettings?.EndYear Is Nothing Then Return "<Any>"

            Select Case CInt(LogItem?.SchedulerSettings?.EndYear)
                Case -1
                    'Ask
                    Return "<Ask>"
                Case 0
                    Return "<Any>"
                Case Else
                    Return CInt(LogItem.SchedulerSettings.EndYear)
            End Select
        End Get
        Set(value As String)
            ' LogItem and SchedulerSettings must not be Nothing here. "<Any>" and "<Ask>" reset
            ' both years, just as they do in StartYearString.
            If String.IsNullOrWhiteSpace(value) OrElse
               value.Trim.Equals("0", StringComparison.InvariantCultureIgnoreCase) OrElse
               value.Trim.Equals("<Any>", StringComparison.InvariantCultureIgnoreCase) Then
                LogItem.SchedulerSettings.StartYear = Nothing
                LogItem.SchedulerSettings.EndYear = Nothing
                NotifyPropertyChanged("StartYearString")
            ElseIf value.Equals("<Ask>", StringComparison.InvariantCultureIgnoreCase) Then
                LogItem.SchedulerSettings.StartYear = -1
                LogItem.SchedulerSettings.EndYear = -1
                NotifyPropertyChanged("StartYearString")
            Else
                LogItem.SchedulerSettings.EndYear = CShort(ToRange(Val(value), 1900, 2099))
                ' This mirrors StartYearString. A start that is unset, "<Ask>" or later than the
                ' new end is pulled down to it, and the same back-and-forth ends once both stored
                ' years agree.
                If LogItem.SchedulerSettings.StartYear Is Nothing OrElse _
                   LogItem.SchedulerSettings.StartYear.Value > Val(value) Then
                    StartYearString = Val(value)
                End If
            End If
            NotifyPropertyChanged("EndYearString")
        End Set
    End Property

#End Region


#Region "Change ItemType Action"

    ''' <summary>
    ''' Called whenever a new <see cref="LogItem"/> object is attached, or the <c>ItemType</c> value is updated externally
    ''' such as from a new <c>LogItem</c> set as the control's <c>DataContext</c> or if the <c>LogItem.ItemType</c> value changes.
    ''' </summary>
    ''' <param name="reason">Represents the reason this method is being called. For example, the control is being initialized,
    ''' a new <c>LogItem</c> attached, or the <c>ItemType</c> value updated by an external source.</param>
    ''' <remarks>This method should never be called directly to set the <c>LogItem.ItemType</c> value. Doing so would create
    ''' a loop between the view model and the control.</remarks>
    Protected Overrides Sub ProcessItemTypeChangedNotification(ByVal reason As LogItemViewModel.ChangedNotificationTypeEnum)
        ' Without station attributes or an item, no list is rebuilt and only the notifications
        ' below are raised.
        If _StationAttributes IsNot Nothing AndAlso LogItem IsNot Nothing Then
            Dim itemType As MyriadItemTypes = LogItem.ItemType
            ' ExtraMusic items use the station's Music attributes. They are looked up under Music
            ' and the placeholder category is built with Music.
            If itemType = MyriadItemTypes.ExtraMusic Then itemType = MyriadItemTypes.Music

            Select Case itemType
                Case MyriadItemTypes.Music, MyriadItemTypes.MusicLibrary, MyriadItemTypes.Promo, MyriadItemTypes.StationId, MyriadItemTypes.AD

                    Dim itemAttrColl = (From attr In _StationAttributes
                                        Where attr.ItemType = itemType
                                        Order By attr.AttributeType, attr.AttributeNumber).ToList
                    Dim catNameColl = (From attr In itemAttrColl
                                       Where attr.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category
                                       Order By attr.AttributeNumber).ToList

                    Dim defaultCatName As String = "(Use Goals)"
                    Select Case itemType
                        Case MyriadItemTypes.Music
                            defaultCatName = "(Use Goals)"
                        Case MyriadItemTypes.AD
                            defaultCatName = "(Any Advert)"
                    End Select
                    ' The placeholder goes at index 0 ahead of the station's categories.
                    ' AvailableCategories therefore always has at least one entry for these item
                    ' types.
                    catNameColl.Insert(0, New StationAttribute(-1, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, -1, defaultCatName))

                    AvailableCategories = catNameColl

#Region "Types"

                    Dim typeColl = (From attr In itemAttrColl
                                    Where attr.AttributeType = AttributeTypeInfo.AttributesTypeEnum.MediaType
                                    Order By attr.AttributeNumber).Select(Function(attr) New SelectableStationAttribute(attr, AddressOf OnSelectedTypeChangedFunction)).ToList

                    If typeColl.Count > 0 Then
                        ' Stored selections are copied onto the new list only on initialisation or
                        ' when a new item is attached. On PropertyChanged, such as an item type
                        ' change on the same item, every entry starts unselected, and the setter
                        ' below then clears the stored attributes of this type.
                        If reason <> ChangedNotificationTypeEnum.PropertyChanged Then
                            Dim attrColl As List(Of ItemAttribute) = LogItem?.SchedulerSettings?.ItemAttributes.Where(
                                Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.MediaType).ToList
                            If attrColl IsNot Nothing AndAlso attrColl.Count > 0 Then
                                For Each ss In typeColl
                                    ss.IsSelected = attrColl.Any(Function(s) s.AttributeNumber = ss.Attribute.AttributeNumber)
                                Next
                            End If
                        End If

                        ' Assigning the list rewrites the stored MediaType attributes from the
                        ' selection. Stored numbers missing from the station's list are dropped,
                        ' and positions are renumbered in AttributeNumber order. For example,
                        ' stored numbers 7 and 3 with only 3 known to the station become a single
                        ' attribute with number 3 at position 1.
                        SelectableTypes = typeColl
                    Else
                        SelectableTypes = New List(Of SelectableStationAttribute)
                    End If

#End Region

#Region "Eras"

                    Dim eraColl = (From attr In itemAttrColl
                                   Where attr.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Era
                                   Order By attr.AttributeNumber).Select(Function(attr) New SelectableStationAttribute(attr, AddressOf OnSelectedEraChangedFunction)).ToList

                    If eraColl.Count > 0 Then
                        If reason <> ChangedNotificationTypeEnum.PropertyChanged Then
                            ' SchedulerSettings is used here without a null check. It was created
                            ' when SelectableTypes was assigned above, so this region must stay
                            ' after the Types region.
                            Dim attrColl As List(Of ItemAttribute) = LogItem?.SchedulerSettings.ItemAttributes.Where(
                                Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Era).ToList
                            If attrColl IsNot Nothing AndAlso attrColl.Count > 0 Then
                                For Each ss In eraColl
                                    ss.IsSelected = attrColl.Any(Function(s) s.AttributeNumber = ss.Attribute.AttributeNumber)
                                Next
                            End If
                        End If

                        SelectableEras = eraColl
                    Else
                        SelectableEras = New List(Of SelectableStationAttribute)
                    End If

#End Region

#Region "Genders"

                    Dim genderColl = (From attr In itemAttrColl
                                      Where attr.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Gender
                                      Order By attr.AttributeNumber).Select(Function(attr) New SelectableStationAttribute(attr, AddressOf OnSelectedGenderChangedFunction)).ToList

                    If genderColl.Count > 0 Then
                        If reason <> ChangedNotificationTypeEnum.PropertyChanged Then
                            Dim attrColl As List(Of ItemAttribute) = LogItem?.SchedulerSettings.ItemAttributes.Where(
                                Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Gender).ToList
                            If attrColl IsNot Nothing AndAlso attrColl.Count > 0 Then
                                For Each ss In genderColl
                                    ss.IsSelected = attrColl.Any(Function(s) s.AttributeNumber = ss.Attribute.AttributeNumber)
                                Next
                            End If
                        End If

                        SelectableGenders = genderColl
                    Else
                        SelectableGenders = New List(Of SelectableStationAttribute)
                    End If

#End Region

#Region "Tags"

                    ' UpdateSelectedTagsSummary and UpdatePreventedTagsSummary read
                    ' SchedulerSettings without creating it. It exists by this point only because
                    ' the Types region above always assigns SelectableTypes, and that setter
                    ' creates SchedulerSettings. Keep the Types region ahead of the Tags and
                    ' Prevented Tags regions.
                    Dim tagColl = (From attr In itemAttrColl
                                   Where attr.AttributeType = AttributeTypeInfo.AttributesTypeEnum.EventTags
                                   Order By attr.AttributeNumber).Select(Function(attr) New SelectableStationAttribute(attr, AddressOf OnSelectedTagChangedFunction)).ToList

                    If tagColl.Count > 0 Then
                        If reason <> ChangedNotificationTypeEnum.PropertyChanged Then
                            Dim attrColl As List(Of ItemAttribute) = LogItem?.SchedulerSettings.ItemAttributes.Where(
                                Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.EventTags).ToList
                            If attrColl IsNot Nothing AndAlso attrColl.Count > 0 Then
                                For Each ss In tagColl
                                    ss.IsSelected = attrColl.Any(Function(s) s.AttributeNumber = ss.Attribute.AttributeNumber)
                                Next
                            End If
                        End If

                        SelectableTags = tagColl
                    Else
                        SelectableTags = New List(Of SelectableStationAttribute)
                    End If

#End Region

#Region "Prevented Tags"

                    Dim prevTagColl = (From attr In itemAttrColl
                                       Where attr.AttributeType = AttributeTypeInfo.AttributesTypeEnum.EventTags
                                       Order By attr.AttributeNumber).Select(Function(attr) New SelectableStationAttribute(attr, AddressOf OnPreventedTagChangedFunction)).ToList

                    If prevTagColl.Count > 0 Then
                        If reason <> ChangedNotificationTypeEnum.PropertyChanged Then
                            Dim attrColl As List(Of ItemAttribute) = LogItem?.SchedulerSettings.PreventedAttributes.Where(
                                Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.EventTags).ToList
                            If attrColl IsNot Nothing AndAlso attrColl.Count > 0 Then
                                For Each ss In prevTagColl
                                    ss.IsSelected = attrColl.Any(Function(s) s.AttributeNumber = ss.Attribute.AttributeNumber)
                                Next
                            End If
                        End If

                        PreventedTags = prevTagColl
                    Else
                        PreventedTags = New List(Of SelectableStationAttribute)
                    End If

#End Region

                ' Empty lists are used instead of Nothing, so each setter removes the stored
                ' attributes of its type and sets its summary to "". SelectableTypes is assigned
                ' first because its setter creates SchedulerSettings, which the tag setters need.
                Case Else
                    'any currently defined selectables and their settings on the object must be cleared
                    'do not set the ItemType. That would cause a loop
                    'Have it set by default, then act accordingly on it here
                    SelectableTypes = New List(Of SelectableStationAttribute)
                    SelectableGenders = New List(Of SelectableStationAttribute)
                    SelectableEras = New List(Of SelectableStationAttribute)
                    SelectableTags = New List(Of SelectableStationAttribute)
                    PreventedTags = New List(Of SelectableStationAttribute)
            End Select
        End If

        ' Runs after the lists are rebuilt, so bindings to the HasSelectable and IsEditable
        ' properties read the new lists before the base class handles the change.
        ProcessMediaIdChangedNotification(reason)
        MyBase.ProcessItemTypeChangedNotification(reason)
    End Sub

#End Region

End Class
