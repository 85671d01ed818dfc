Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports Prism.Commands
Imports Prism.Events
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Xceed.Wpf.DataGrid

Partial Public Class MediaLibraryView
    Inherits System.Windows.Controls.UserControl

#Region "Construction/Disposal"

    Public Event MediaItemLeftDoubleClicked As EventHandler(Of MediaItemLeftDoubleClickedArgs)

#Region "Filter on Fly"

    Private Sub CRAddressComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRAddressComboBox.DropDownOpened

        ' Without a database the Loaded handler assigns no Tag state, so the autocomplete routine
        ' is not called.
        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "address")

        End If

    End Sub

    Private Sub CRComposerComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRComposerComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "composer")

        End If

    End Sub

    Private Sub CRCustom1ComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRCustom1ComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "custom1")

        End If

    End Sub

    Private Sub CRCustom2ComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRCustom2ComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "custom2")

        End If

    End Sub

    Private Sub CRCustom3ComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRCustom3ComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "custom3")

        End If

    End Sub

    Private Sub CRCustom4ComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRCustom4ComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "custom4")

        End If

    End Sub

    Private Sub CRISRCComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRISRCComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "ISRC")

        End If

    End Sub

    Private Sub CRLabelComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRLabelComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "RecordLabel")

        End If

    End Sub

    Private Sub CRLicenseComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRLicenseComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "License")

        End If

    End Sub

    Private Sub CRLyricistComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRLyricistComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "Lyricist")

        End If

    End Sub

    Private Sub CRPerformerComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRPerformerComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "Performer")

        End If

    End Sub

    Private Sub CRPromoterComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRPromoterComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "Promoter")

        End If

    End Sub

    Private Sub CRPRSComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRPRSComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "PRS")

        End If

    End Sub

    Private Sub CRPublisherComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRPublisherComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "Publisher")

        End If

    End Sub

    Private Sub CRRecordingNoComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRRecordingNoComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "RecordingNumber")

        End If

    End Sub

    Private Sub CRTitleComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CRTitleComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteCopyrightComboBoxdropDownOpened(DirectCast(sender, ComboBox), "CopyrightTitle")

        End If

    End Sub

    ''' <summary>
    ''' The general text combos pass no field key, because the read method stored in each one's Tag
    ''' already targets a single field.
    ''' </summary>
    Private Sub TitleComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles TitleComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteComboBoxdropDownOpened(DirectCast(sender, ComboBox))

        End If

    End Sub

    Private Sub ArtistNameComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles ArtistNameComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteComboBoxdropDownOpened(DirectCast(sender, ComboBox))

        End If

    End Sub

    Private Sub DescriptionComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles DescriptionComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteComboBoxdropDownOpened(DirectCast(sender, ComboBox))

        End If

    End Sub

    Private Sub AlbumTitleComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles AlbumTitleComboBox.DropDownOpened

        If MyriadDatabase IsNot Nothing Then

            AutoCompleteComboBoxdropDownOpened(DirectCast(sender, ComboBox))

        End If

    End Sub

#End Region

#End Region

#Region "Metadata Grid Selected Items"

    ''' <summary>
    ''' View-level event that re-raises the results grid's selection changes, with the grid as
    ''' sender and the grid's own arguments, so outside code can react without reaching into the
    ''' grid.
    ''' </summary>
    Public Event SelectionChanged As SelectionChangedEventHandler

    ''' <summary>
    ''' The refresh comes before the event is raised, so listeners see the edit command already
    ''' re-evaluated against the new selection.
    ''' </summary>
    Private Sub SearchResultsGrid_SelectionChanged(sender As Object, e As DataGridSelectionChangedEventArgs) Handles SearchResultsGrid.SelectionChanged

        ' Tells command-bound controls to query EditMediaCommand's CanExecute again, so their
        ' enabled state follows the new selection.
        EditMediaCommand.RaiseCanExecuteChanged()

        RaiseEvent SelectionChanged(sender, e)

    End Sub

    Public ReadOnly Property HasSelectedItems As Boolean
        Get
            ' Returns False both when the grid has no selection collection and when it is empty;
            ' for example, one selected row gives Count 1 and so True.
            Return Not (SearchResultsGrid.SelectedItems Is Nothing) AndAlso Not (SearchResultsGrid.SelectedItems.Count = 0)
        End Get
    End Property

#End Region

#Region "Metadata Grid Multi-Select Filters"

    ''' <summary>
    ''' Copies the filter tree's selected node into the view model, which owns the filtering that
    ''' follows.
    ''' </summary>
    Private Sub FiltersTree_SelectedItemChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles FiltersTree.SelectedItemChanged

        ' Selection changes that happen before a view model is attached are dropped rather than
        ' stored.
        If ViewModel Is Nothing Then
            Return
        End If

        ' The null-conditional access means missing event arguments set SelectedFilter to Nothing
        ' instead of throwing.
        ViewModel.SelectedFilter = e?.NewValue

    End Sub

    ''' <summary>
    ''' Plain backing field with no change notification, so bindings will not see updates made
    ''' through the property.
    ''' </summary>
    Private _WarningsIgnoreLogReference As Integer
    Public Property WarningsIgnoreLogReference() As Integer
        Get
            Return _WarningsIgnoreLogReference
        End Get
        Set(ByVal value As Integer)
            _WarningsIgnoreLogReference = value
        End Set
    End Property

    Private _WarningsLogDateTimeLocal As DateTime
    Public Property WarningsLogDateTimeLocal() As DateTime
        Get
            Return _WarningsLogDateTimeLocal
        End Get
        Set(ByVal value As DateTime)
            _WarningsLogDateTimeLocal = value
        End Set
    End Property

#End Region

    Private _ItemInformation As MediaItemInfoViewModel
    Public Property ItemInformation() As MediaItemInfoViewModel
        Get
            Return _ItemInformation
        End Get
        Set(ByVal value As MediaItemInfoViewModel)
            ' Notification is raised only on a real change, judged by MediaItemInfoViewModel's
            ' Equals. While the current value is Nothing, any assignment notifies, so setting
            ' Nothing over Nothing still raises ItemInformation.
            If _ItemInformation Is Nothing OrElse Not _ItemInformation.Equals(value) Then
                _ItemInformation = value
                NotifyPropertyChanged("ItemInformation")
            End If
        End Set
    End Property

#Region "Load Event"

    ''' <summary>
    ''' Sets up the view's culture and the per-combo fill state. The drop-down handlers depend on
    ''' the Tags assigned here, so this must run before any filter drop-down opens.
    ''' </summary>
    Private Sub MediaLibraryView_Loaded(sender As Object, e As RoutedEventArgs)

        'Culture for View Text
        Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        'Copyright
        If MyriadDatabase IsNot Nothing Then

            ' Each general combo stores a method reference rather than data, so nothing is read
            ' from the database until the autocomplete routine uses the stored FillTask.
            TitleComboBox.Tag = New ComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllItemTitlesAsync}
            ArtistNameComboBox.Tag = New ComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllArtistNamesAsync}
            DescriptionComboBox.Tag = New ComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllDescriptionsAsync}

            AlbumTitleComboBox.Tag = New ComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllAlbumTitlesAsync}

            CRAddressComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRComposerComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRCustom1ComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRCustom2ComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRCustom3ComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRCustom4ComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRISRCComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRLabelComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRLicenseComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRLyricistComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRPerformerComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRPromoterComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRPRSComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRPublisherComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRRecordingNoComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}
            CRTitleComboBox.Tag = New CopyrightComboStateInfo With {.FillTask = AddressOf MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync}

        End If

    End Sub

#End Region

#Region "Filtering by Date and Ending"

    ''' <summary>
    ''' Reacts only to IsSchedulePlusEnabled by updating the visibility of the SchedulePlus grid
    ''' columns. Every other property name falls through the Select Case and is ignored.
    ''' </summary>
    Private Sub _ViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        Select Case e.PropertyName
            Case NameOf(ViewModel.IsSchedulePlusEnabled)

                UpdateSchedulePlusColumnsVisibility()

        End Select

    End Sub

#End Region

End Class
