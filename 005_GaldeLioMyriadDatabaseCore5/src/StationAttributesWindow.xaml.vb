' Lets a user edit one station's attributes, grouped by media item type and attribute type, with
' default rule sets for music and video attributes. The constructor starts LoadAttributesAsync,
' which reads rule sets, station attributes and attribute types concurrently and builds a
' three-level tree: an ItemTypeAttributes per item type, an AttributeTypeInfo per attribute type,
' and AttributeSettings numbered from 1 with blank placeholders filling gaps. Commands bound to
' the view add, delete and edit entries in memory only. OK validates blank entries that items
' still use, then deletes and writes everything over one shared connection, including trailing
' entries removed earlier and held in _DeletedAttributes.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input

Namespace Stations.Attributes

Public Class StationAttributesWindow
    Implements INotifyPropertyChanged

#Region " Class ItemTypeAttributes "

    ''' <summary>
    ''' Groups everything for one media item type: Items holds one AttributeTypeInfo per attribute
    ''' type read from the database, in the order LoadAttributesAsync adds them.
    ''' </summary>
    Public Class ItemTypeAttributes
        Public ReadOnly Property ItemType As MediaItemTypes

        Friend Sub New(ByVal itemType As MediaItemTypes)
            _ItemType = itemType
        End Sub

        ''' <summary>
        ''' Holds one attribute type for one item type, plus the ordered list of that type's
        ''' attributes. The list's numbers run 1, 2, 3 with no gaps, which AddAttribute and
        ''' DeleteAttribute rely on.
        ''' </summary>
        Public Class AttributeTypeInfo
            Implements INotifyPropertyChanged

            Public ReadOnly Property ItemType As MediaItemTypes

            ''' <summary>
            ''' Uses the imported AttributeTypeInfo type with its namespace, because inside this
            ''' class the bare name refers to the nested class itself.
            ''' </summary>
            Private _AttributeTypeInfo As MyriadMediaEngineCore5.AttributeTypeInfo
            Public Property TypeInfo As MyriadMediaEngineCore5.AttributeTypeInfo
                Get
                    Return _AttributeTypeInfo
                End Get
                Set(value As MyriadMediaEngineCore5.AttributeTypeInfo)
                    _AttributeTypeInfo = value
                End Set
            End Property

            Friend Sub New(ByVal itemType As MediaItemTypes, ByVal attrTypeInfo As MyriadMediaEngineCore5.AttributeTypeInfo)
                _ItemType = itemType
                Me.TypeInfo = attrTypeInfo
            End Sub

            Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
            End Sub
            Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

            ''' <summary>
            ''' Declared WithEvents so the CollectionChanged handler below is wired up.
            ''' LastAttribute is computed from this list, so it cannot raise its own change notice.
            ''' </summary>
            Private WithEvents _Attributes As New ObjectModel.ObservableCollection(Of AttributeSettings)
            Public ReadOnly Property Attributes As ObjectModel.ObservableCollection(Of AttributeSettings)
                Get
                    Return _Attributes
                End Get
            End Property

            ''' <summary>
            ''' Nothing when the list is empty; otherwise the attribute with the highest number,
            ''' because the list is kept in number order.
            ''' </summary>
            Public ReadOnly Property LastAttribute As AttributeSettings
                Get
                    Return _Attributes.LastOrDefault
                End Get
            End Property
            ''' <summary>
            ''' Any add, remove or reset can change which item is last, so the notice is raised for
            ''' every kind of change.
            ''' </summary>
            Private Sub _Attributes_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _Attributes.CollectionChanged
                NotifyPropertyChanged("LastAttribute")
            End Sub

        End Class

        Public ReadOnly Property Items As New ObjectModel.ObservableCollection(Of AttributeTypeInfo)

    End Class

#End Region

#Region " Class AttributeSettings "

    ''' <summary>
    ''' Pairs a station attribute with its rule set. LoadAttributesAsync and the commands give only
    ''' music and video attributes a rule set; other item types keep RuleSet as Nothing.
    ''' </summary>
    Public Class AttributeSettings
        Implements INotifyPropertyChanged

        Public Sub New()
        End Sub
        ''' <summary>
        ''' For music and video builds a CategoryDefault rule set keyed by the attribute number,
        ''' left unpopulated; callers such as AddAttribute then call SetToDefaults. Other item types
        ''' fall through the Select and get no rule set.
        ''' </summary>
        Public Sub New(ByVal attribute As StationAttribute)
            Me.Attribute = attribute
            Select Case attribute.ItemType
                Case MediaItemTypes.Video, MediaItemTypes.music
                    RuleSet = New RuleSet(CType(attribute.ItemType, MyriadItemTypes), RuleSet.SetTypeEnum.CategoryDefault, 0, attribute.AttributeNumber)

            End Select
        End Sub
        ''' <summary>
        ''' Used when loading, where ruleSet is whatever matching set was read and may be Nothing.
        ''' </summary>
        Public Sub New(ByVal attribute As StationAttribute, ByVal ruleSet As RuleSet)
            Me.Attribute = attribute
            Me.RuleSet = ruleSet
        End Sub

        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged


        Private _Attribute As StationAttribute
        Public Property Attribute As StationAttribute
            Get
                Return _Attribute
            End Get
            Set(ByVal value As StationAttribute)
                ' Raises a notice only when the new value differs by Equals, or when no value was
                ' held before.
                If _Attribute Is Nothing OrElse Not _Attribute.Equals(value) Then
                    _Attribute = value
                    NotifyPropertyChanged("Attribute")
                End If
            End Set
        End Property

        Private _RuleSet As RuleSet
        Public Property RuleSet As RuleSet
            Get
                Return _RuleSet
            End Get
            Set(value As RuleSet)
                If _RuleSet Is Nothing OrElse Not _RuleSet.Equals(value) Then
                    _RuleSet = value
                    NotifyPropertyChanged("RuleSet")
                End If
            End Set
        End Property

    End Class

#End Region

    ''' <summary>
    ''' Told about OK and Cancel clicks in the handlers below.
    ''' </summary>
    Private ReadOnly _WindowWatcher As New WindowWatcher(Me)

    Private _MyriadDatabase As MyriadDatabase
    Private _StationId As Integer
    ''' <summary>
    ''' Stays Nothing until LoadAttributesAsync finishes, or for good if the load fails;
    ''' DeleteAttribute and OK iterate it.
    ''' </summary>
    Private _AllItemTypeAttributes As ObjectModel.ObservableCollection(Of ItemTypeAttributes)

    Private _SelectedItemTypeAttribute As ItemTypeAttributes
    Public Property SelectedItemTypeAttribute As ItemTypeAttributes
        Get
            Return _SelectedItemTypeAttribute
        End Get
        Set(value As ItemTypeAttributes)
            If _SelectedItemTypeAttribute Is Nothing OrElse Not _SelectedItemTypeAttribute.Equals(value) Then
                _SelectedItemTypeAttribute = value
                NotifyPropertyChanged("SelectedItemTypeAttribute")
            End If
        End Set
    End Property

    ''' <summary>
    ''' LoadAttributesAsync is an Async Sub, so the constructor returns before any data arrives. The
    ''' view fills in later through the AllItemTypeAttributes change notice.
    ''' </summary>
    Public Sub New(ByVal myriadDatabase As MyriadDatabase, ByVal stationId As Integer)
        InitializeComponent()

        _MyriadDatabase = myriadDatabase
        _StationId = stationId

        LoadAttributesAsync()

    End Sub

    ''' <summary>
    ''' Every attribute type read from the database, filled by LoadAttributesAsync; EditAliases
    ''' looks up an attribute's type in it.
    ''' </summary>
    Private _AllAttributeTypes As ObjectModel.ObservableCollection(Of AttributeTypeInfo)
    ''' <summary>
    ''' Appends an attribute after the highest existing number, e.g. numbers 1..3 give 4 and an
    ''' empty list gives 1. The default description becomes "&lt;item type&gt; &lt;type
    ''' description&gt; 4". Nothing reaches the database until OK.
    ''' </summary>
    Private Sub AddAttribute(ByVal ati As ItemTypeAttributes.AttributeTypeInfo)
        If ati IsNot Nothing Then

            Dim nextAttributeNumber As Integer = 1
            If ati.Attributes.Count > 0 Then
                nextAttributeNumber = ati.Attributes.Last.Attribute.AttributeNumber + 1
            End If

            ' Create a new LOCAL Description for this Attribute.
            '   When the user saves things this will be copied to the database if it is ok.
            Dim newAttribute As New StationAttribute(_StationId, ati.ItemType, ati.TypeInfo.AttributeType, nextAttributeNumber,
                                                     $"{ati.ItemType.ToString} {ati.TypeInfo.Description} {nextAttributeNumber.ToString}")
            ' Starts with the default category colour for this item type and number, as load does
            ' for placeholders.
            newAttribute.BackColor = MyriadDatabase.GetCategoryDefaultColours(CType(newAttribute.ItemType, MyriadItemTypes), newAttribute.AttributeNumber)

            Dim newAttributeSettings As New AttributeSettings(newAttribute)

            ' Make sure the RuleSet (for any Attributes bodged to having a RuleSet) is set to defaults.
            If newAttributeSettings.RuleSet IsNot Nothing Then
                newAttributeSettings.RuleSet.SetToDefaults(CType(newAttribute.ItemType, MyriadItemTypes))
            End If

            ' Adding to the observable list also updates LastAttribute through the
            ' CollectionChanged handler.
            ati.Attributes.Add(newAttributeSettings)

            ' If this Attribute has just been re-added then remove it from the Deleted list.
            Dim existing = _DeletedAttributes.Where(Function(a) a.Attribute.ItemType = newAttribute.ItemType And
                                                                a.Attribute.AttributeType = newAttribute.AttributeType And
                                                                a.Attribute.AttributeNumber = newAttribute.AttributeNumber).FirstOrDefault
            If existing IsNot Nothing Then
                _DeletedAttributes.Remove(existing)
            End If

        End If

    End Sub
    Public ReadOnly Property AddAttributeCommand As New DelegateCommand(Of ItemTypeAttributes.AttributeTypeInfo)(AddressOf AddAttribute)

    Public ReadOnly Property EditAliasesCommand As New DelegateCommand(Of StationAttribute)(AddressOf EditAliases)
    ''' <summary>
    ''' Gives the dialog a copy of the aliases and the matching type info, which is Nothing if no
    ''' type matches. Aliases are replaced only when the dialog returns True.
    ''' </summary>
    Private Sub EditAliases(attr As StationAttribute)
        If attr IsNot Nothing Then
            Dim eaw As New EditAliasesWindow(attr.Aliases.ToList, _AllAttributeTypes.FirstOrDefault(Function(a) a.AttributeType = attr.AttributeType)) With {.Owner = Me}
            If eaw.ShowDialog.GetValueOrDefault Then
                attr.Aliases = eaw.Aliases
            End If
            eaw.Close()
            eaw = Nothing
        End If
    End Sub

    Public ReadOnly Property EditAttributeRulesCommand As New DelegateCommand(Of AttributeSettings)(AddressOf ExecuteEditAttributeRules, AddressOf CanExecuteEditAttributeRules)
    ''' <summary>
    ''' Enables rule editing only for music and video, the item types that can carry a rule set.
    ''' </summary>
    Private Function CanExecuteEditAttributeRules(ByVal arg As AttributeSettings) As Boolean
        If arg Is Nothing Then
            Return False
        Else
            Select Case arg.Attribute.ItemType
                Case MediaItemTypes.Video, MediaItemTypes.music
                    Return True
                Case Else
                    Return False
            End Select
        End If
    End Function
    ''' <summary>
    ''' Creates and defaults a rule set first if the attribute lacks one. The dialog is given the
    ''' same object as arg.RuleSet, so both names share one Rules collection.
    ''' </summary>
    Private Sub ExecuteEditAttributeRules(ByVal arg As AttributeSettings)
        If arg IsNot Nothing Then
            Select Case arg.Attribute.ItemType
                Case MediaItemTypes.Video, MediaItemTypes.music
                    Dim preferredRuleSetType As RuleSet.SetTypeEnum =
                        RuleSet.SetTypeEnum.CategoryDefault
                    If arg.RuleSet Is Nothing Then
                        arg.RuleSet = New RuleSet(CType(arg.Attribute.ItemType, MyriadItemTypes), preferredRuleSetType, 0, arg.Attribute.AttributeNumber)
                        arg.RuleSet.SetToDefaults(CType(arg.Attribute.ItemType, MyriadItemTypes))
                    End If
                    Dim editedRuleSet = arg.RuleSet

                    Dim ewa As New EditRuleSetWindow(_MyriadDatabase, 0, CType(arg.Attribute.ItemType, MyriadItemTypes),
                                                 EditRuleSetWindow.RuleTypeEnum.CategoryDefaults) With {
                                                     .RuleSet = editedRuleSet,
                                                     .Owner = Me
                                                 }
                    HelperWpf.CenterOverElement(ewa, Me)
                    If ewa.ShowDialog.GetValueOrDefault Then
                        With arg.RuleSet
                            .OverrideDefaultRules = editedRuleSet.OverrideDefaultRules
                            ' The snapshot is required: Rules and editedRuleSet.Rules are the same
                            ' collection, so clearing it without a copy would empty the source and
                            ' lose every rule.
                            Dim editedRules = editedRuleSet.Rules.ToList
                            .Rules.Clear()
                            For Each rule In editedRules : .Rules.Add(rule) : Next
                        End With
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Trailing attributes removed from their lists. OK deletes them from the database before
    ''' writing the rest.
    ''' </summary>
    Private ReadOnly _DeletedAttributes As New List(Of AttributeSettings)
    Public ReadOnly Property DeleteAttributeCommand As New DelegateCommand(Of AttributeSettings)(AddressOf DeleteAttribute)
    ''' <summary>
    ''' Refuses if any item uses the attribute. Removing the last entry keeps the numbers
    ''' contiguous; a middle entry is blanked instead. E.g. with 1, 2, 3, deleting 2 leaves a blank
    ''' 2 that OK deletes from the database; deleting 3 removes it, so the next add reuses 3.
    ''' </summary>
    Private Sub DeleteAttribute(attr As AttributeSettings)
        If attr IsNot Nothing Then
            Dim response = MessageBox.Show(Me, $"Are you sure you want to delete '{attr.Attribute.Description}'", GetApplicationTitle,
                                           MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            ' No is the default button, so only an explicit Yes goes ahead.
            If response <> MessageBoxResult.No Then
                Dim itemTypeAttributes = _AllItemTypeAttributes.Where(Function(s) s.ItemType = attr.Attribute.ItemType).FirstOrDefault
                If itemTypeAttributes IsNot Nothing Then
                    Dim attrTypeItems = itemTypeAttributes.Items.Where(Function(t) t.TypeInfo.AttributeType = attr.Attribute.AttributeType).FirstOrDefault
                    If attrTypeItems IsNot Nothing Then
                        ' Counted straight from the database, so a number held only in memory
                        ' gives whatever count the database has for that key.
                        Dim itemCount = _MyriadDatabase.ReadItemCountUsingStationAttribute(_StationId, itemTypeAttributes.ItemType, attrTypeItems.TypeInfo.AttributeType, attr.Attribute.AttributeNumber, False)
                        If itemCount > 0 Then
                            MessageBox.Show(
                                $"You cannot remove {EnumDescription(itemTypeAttributes.ItemType)} {attrTypeItems.TypeInfo.Description} {attr.Attribute.AttributeNumber.ToString} ('{attr.Attribute.Description}') from the database because it is currently in use by {itemCount.ToString} items.",
                                GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Else
                            If attr Is attrTypeItems.Attributes.Last Then
                                attrTypeItems.Attributes.Remove(attr)
                                If Not _DeletedAttributes.Where(Function(a) a.Attribute.ItemType = attr.Attribute.ItemType And
                                                                  a.Attribute.AttributeType = attr.Attribute.AttributeType And
                                                                  a.Attribute.AttributeNumber = attr.Attribute.AttributeNumber).Any Then
                                    ' The duplicate check keeps one delete per key, even after
                                    ' several add/delete rounds.
                                    _DeletedAttributes.Add(attr)
                                End If
                            Else
                                With attr.Attribute
                                    .AliasesAsString = "" ' Since we don't want to write the existing back again.
                                    ' An empty description is what OK treats as "delete this row".
                                    .Description = ""
                                    .BackColor = Nothing
                                End With
                                If attr.RuleSet IsNot Nothing Then
                                    With attr.RuleSet
                                        .OverrideDefaultRules = False
                                        .Rules.Clear()
                                    End With
                                End If

                            End If
                        End If

                    End If
                End If
            End If
        End If
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Sets the window language from the thread's culture so bindings format numbers and dates
        ' for the user instead of the WPF default.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

    End Sub

    ''' <summary>
    ''' Starts all four reads before the first await so they run concurrently. Station attributes
    ''' are filtered below by station, item type and attribute type. If any read fails, the error is
    ''' reported and the tree stays Nothing.
    ''' </summary>
    Private Async Sub LoadAttributesAsync()

        ' Read All the ...
        '   1. RuleSets (music and video).
        '   2. My Station Attributes.
        '   3. AttributeTypes.
        Dim musicRuleSetsTask = _MyriadDatabase.ScheduleStorage.ReadRuleSetsAsync(0, MyriadItemTypes.music, RuleSet.SetTypeEnum.CategoryDefault, Nothing, Nothing, False, False)
        Dim videoRuleSetsTask = _MyriadDatabase.ScheduleStorage.ReadRuleSetsAsync(0, MyriadItemTypes.Video, RuleSet.SetTypeEnum.CategoryDefault, Nothing, Nothing, False, False)
        Dim attributesTask = _MyriadDatabase.ReadStationAttributesAsync(-1, CType(-1, MediaItemTypes), CType(-1, AttributeTypeInfo.AttributesTypeEnum), False)
        Dim atTask = _MyriadDatabase.ReadAttributeTypesAsync()

        Try
            Await Task.WhenAll(New Task() {musicRuleSetsTask, videoRuleSetsTask, attributesTask, atTask})
        Catch ex As Exception
            ReportError("reading the information from the database", ex, False)
            Exit Sub
        End Try

        _AllAttributeTypes = New ObjectModel.ObservableCollection(Of AttributeTypeInfo)(atTask.Result)
        Dim allItemTypes As New ObjectModel.ObservableCollection(Of ItemTypeAttributes)

        ' For each ItemType.
        '   Read in the RuleSets appropriate to the ItemType (music VS video).
        '   Add an ItemTypeAttributes for each ItemType.
        '     Add an ItemTypeAttributes.AttributeTypeInfo for each AttributeType.
        '       Add a StationAttribute (maybe faked up if DNE).

        For Each itemType In {MediaItemTypes.music, MediaItemTypes.Video, MediaItemTypes.WebStream, MediaItemTypes.Synthetic}
            ' Copied into a local that the lambdas below capture.
            Dim isItemType As MediaItemTypes = itemType
            ' Both stay Nothing for WebStream and Synthetic, so the If below gives their
            ' attributes no rule set.
            Dim ruleSetType As RuleSet.SetTypeEnum? = Nothing
            Dim allRuleSets As List(Of RuleSet) = Nothing
            Select Case isItemType
                Case MediaItemTypes.music
                    ruleSetType = RuleSet.SetTypeEnum.CategoryDefault
                    allRuleSets = musicRuleSetsTask.Result
                Case MediaItemTypes.Video
                    ruleSetType = RuleSet.SetTypeEnum.CategoryDefault
                    allRuleSets = videoRuleSetsTask.Result
            End Select

            Dim itemTypeAttributes As New ItemTypeAttributes(isItemType)
            For Each typeInfo In _AllAttributeTypes
                ' Each item type gets its own type-info object, so nothing is shared between
                ' branches of the tree.
                Dim attrTypeInfo As New ItemTypeAttributes.AttributeTypeInfo(isItemType, New AttributeTypeInfo(typeInfo.AttributeType, typeInfo.Description))
                Dim attributesOrdered = attributesTask.Result.OrderBy(Function(i) i.AttributeNumber)          ' Can't rely on getting them back from the DB in order.
                Dim attributes = attributesOrdered.Where(Function(i) i.StationId = _StationId And
                                                             i.ItemType = isItemType And
                                                             i.AttributeType = typeInfo.AttributeType)
                ' Although MyriadFolders music attributes start at 3 (because of the pre-reserved Media Types), the Administrator Folders start at 1.
                Dim nextAttributeNumber As Integer = 1
                ' Fills gaps with blank placeholders so the list runs from 1 with no holes. E.g.
                ' stored numbers 1, 2, 5 give placeholders 3 and 4. Placeholders keep an empty
                ' description, so OK deletes them unless the user names them.
                For Each attr In attributes
                    ' Reuses nextAttributeNumber as the loop counter. When the stored number is
                    ' not above it, the loop body does not run.
                    For nextAttributeNumber = nextAttributeNumber To attr.AttributeNumber - 1
                        Dim dummyStationAttribute = New StationAttribute(_StationId, isItemType, typeInfo.AttributeType, nextAttributeNumber, "")
                        dummyStationAttribute.BackColor = MyriadDatabase.GetCategoryDefaultColours(CType(dummyStationAttribute.ItemType, MyriadItemTypes), dummyStationAttribute.AttributeNumber)
                        ' Find the Attribute's RuleSet if any.
                        Dim dummyRuleSet = If(allRuleSets Is Nothing, Nothing, allRuleSets.Where(Function(r) r.SetType = ruleSetType And
                                     r.AttributeNumber = dummyStationAttribute.AttributeNumber).FirstOrDefault)
                        attrTypeInfo.Attributes.Add(New AttributeSettings(dummyStationAttribute, dummyRuleSet))
                    Next
                    ' Find the Attribute's RuleSet if any.
                    Dim attrRuleSet = If(allRuleSets Is Nothing, Nothing, allRuleSets.Where(Function(r) r.SetType = ruleSetType And
                                     r.AttributeNumber = attr.AttributeNumber).FirstOrDefault)
                    attrTypeInfo.Attributes.Add(New AttributeSettings(attr, attrRuleSet))
                    ' Resets the counter past this attribute whether or not the gap loop ran.
                    nextAttributeNumber = attr.AttributeNumber + 1
                Next
                itemTypeAttributes.Items.Add(attrTypeInfo)
            Next
            allItemTypes.Add(itemTypeAttributes)
        Next
        ' Setting the property, not the field, raises the change notice and selects the first item
        ' type.
        AllItemTypeAttributes = allItemTypes

    End Sub
    Public Property AllItemTypeAttributes As ObjectModel.ObservableCollection(Of ItemTypeAttributes)
        Get
            Return _AllItemTypeAttributes
        End Get
        Private Set(value As ObjectModel.ObservableCollection(Of ItemTypeAttributes))
            ' On a new collection it also selects the first item type, which is music given the
            ' load order.
            If _AllItemTypeAttributes Is Nothing OrElse Not _AllItemTypeAttributes.Equals(value) Then
                _AllItemTypeAttributes = value
                NotifyPropertyChanged(NameOf(AllItemTypeAttributes))
                If _AllItemTypeAttributes IsNot Nothing Then
                    SelectedItemTypeAttribute = _AllItemTypeAttributes.FirstOrDefault
                End If
            End If
        End Set
    End Property

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub

    ''' <summary>
    ''' Marks Enter as handled so the key press goes no further than this text box.
    ''' </summary>
    Private Sub AutoSelectTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs in two passes. First, any blank attribute that items still use must get an automatic
    ''' description, or the save is abandoned. Then all changes are written. Any early Exit Sub
    ''' leaves the window open with no DialogResult.
    ''' </summary>
    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click

        _WindowWatcher.UserClickedOk()

        With _MyriadDatabase
            For Each iTypeAttrs In _AllItemTypeAttributes
                For Each atti In iTypeAttrs.Items
                    For Each at In atti.Attributes
                        If String.IsNullOrWhiteSpace(at.Attribute.Description) Then
                            ' Read synchronously, once for each blank attribute.
                            Dim itemCount = .ReadItemCountUsingStationAttribute(_StationId,
                                                                              iTypeAttrs.ItemType, atti.TypeInfo.AttributeType, at.Attribute.AttributeNumber, False)
                            If itemCount > 0 Then
                                If MessageBox.Show($"{EnumDescription(iTypeAttrs.ItemType)} {atti.TypeInfo.Description} {at.Attribute.AttributeNumber.ToString} contains {itemCount.ToString} items so must have a Description.{vbNewLine}{vbNewLine}Do you want the Description to be re-created automatically?",
                                               GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                                    Exit Sub
                                End If
                                ' Create a default Description to avoid Data violations in the database.
                                at.Attribute.Description = $"{EnumDescription(iTypeAttrs.ItemType)} {atti.TypeInfo.Description} {at.Attribute.AttributeNumber.ToString}"
                            End If
                        End If
                    Next
                Next
            Next

            ' Delete/Add/Update the Attributes.
            ' We need a connection to be shared across the writes of the Attributes.
            Try
                ' One connection serves every attribute delete and write, and Using closes it
                ' after the last step or on an exception.
                Using connection As SqlConnection = Await .GetNewDbConnectionAsync(False)

                    ' Delete the Deleted Attributes.
                    For Each aDel In _DeletedAttributes
                        ' Delete the whole line (aDel) in all its IDS (Media Item Id + Attribute Type Id).
                        Dim deleted = Await .DeleteStationAttributeByCnAsync(connection, aDel.Attribute, False)
                    Next

                    ' Delete the Attributes with no Description and update the rest (and any RuleSet).
                    For Each iTypeAttrs In _AllItemTypeAttributes
                        For Each atti In iTypeAttrs.Items
                            For Each at In atti.Attributes
                                ' Blank entries, whether blanked by DeleteAttribute or
                                ' placeholders left empty, are deleted. Any write that returns
                                ' False stops the save at that point.
                                If String.IsNullOrWhiteSpace(at.Attribute.Description) Then
                                    If Not Await .DeleteStationAttributeByCnAsync(connection, at.Attribute, False) Then
                                        Exit Sub
                                    End If
                                Else
                                    If Not .WriteStationAttributeByCn(connection, at.Attribute, False) Then
                                        Exit Sub
                                    Else
                                        If at.RuleSet IsNot Nothing Then
                                            ' The rule set write is not given the shared
                                            ' connection. It runs only after its attribute was
                                            ' written.
                                            If Not Await .ScheduleStorage.WriteRuleSetAsync(0, at.RuleSet, False) Then
                                                Exit Sub
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    Next

                End Using
            Catch ex As Exception
                ReportError("getting a connection to the database to update the Station Attributes", ex, False)
            End Try
        End With

        ' Reached after the writes finish or after a reported exception, and closes the dialog
        ' with a True result.
        DialogResult = True

    End Sub

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

End Class

End Namespace
