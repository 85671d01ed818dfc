' Provides the code-behind for a WPF view that lists contacts, filters them by a find box and a
' category tree, and offers contact and category actions through Prism DelegateCommands. Filtering
' is handed to the bound ContactCollectionViewModel's FilterContactsCommand. Category changes go
' through the view model's add, rename and remove methods. Contacts are read in full from its
' DirectoryDatabase and then passed to the host through the OpenContact, OpenNewContact or
' ContactDoubleClicked events. The can-execute functions read the current user's
' DirectoryPermissions, and command states are re-queried whenever the view model's
' SelectedContact changes. The ViewDocking setting rebuilds the grid so the contacts grid sits in
' either the third column or the third row.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports GaldeLio.Common5
Imports Microsoft.Win32
Imports Prism.Commands

Public Class ContactCollectionView
    Implements INotifyPropertyChanged

#Region " INotifyPropertyChanged Implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "View Variables"
    ''' <summary>
    ''' These events are raised only after the full contact has been read from the database; the
    ''' arguments carry that contact and a reference.
    ''' </summary>
    Public Event ContactDoubleClicked(sender As Object, e As DirectoryEventArgs)
    Public Event OpenNewContact(sender As Object, e As DirectoryEventArgs)
    Public Event OpenContact(sender As Object, e As DirectoryEventArgs)

    ''' <summary>
    ''' Enabled whenever the command parameter is a FilteredContact rather than Nothing.
    ''' </summary>
    Public Property OpenContactCommand As New DelegateCommand(Of FilteredContact)(AddressOf OnOpenContact, AddressOf IsContactSelected)

    Public Property NewCategoryCommand As New DelegateCommand(Of Category)(AddressOf CreateNewCategory, AddressOf CanEditDirectorySettings)
    Public Property RenameCategoryCommand As New DelegateCommand(Of Category)(AddressOf RenameCategory, AddressOf CanEditDirectorySettings)
    Public Property DeleteCategoryCommand As New DelegateCommand(Of Category)(AddressOf DeleteCategory, AddressOf CanEditDirectorySettings)
    ''' <summary>
    ''' Shared by the new, rename and delete category commands, and the argument is ignored. It
    ''' returns False only when permissions are loaded and deny directory-setting edits. With no
    ''' current user or no permissions object, the commands stay enabled.
    ''' </summary>
    Private Function CanEditDirectorySettings(obj As Object) As Boolean
        If Me.ViewModel.DirectoryDatabase?.CurrentUser?.DirectoryPermissions IsNot Nothing Then
            If Not Me.ViewModel.DirectoryDatabase.CurrentUser.DirectoryPermissions.CanEditDirectorySettings Then
                Return False
            End If
        End If
        Return True
    End Function

    Public Property CopyContactCommand As New DelegateCommand(Of FilteredContact)(AddressOf OnCopyContact, AddressOf CanCopyContact)
    ''' <summary>
    ''' A contact must be selected first. After that, copying is refused only when loaded
    ''' permissions deny contact editing.
    ''' </summary>
    Private Function CanCopyContact(obj As FilteredContact) As Boolean
        If Not IsContactSelected(obj) Then
            Return False
        End If
        If Me.ViewModel?.DirectoryDatabase?.CurrentUser?.DirectoryPermissions IsNot Nothing Then
            If Not Me.ViewModel.DirectoryDatabase.CurrentUser.DirectoryPermissions.CanEditContacts Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Re-runs the filter with whatever text is currently in the find box.
    ''' </summary>
    Public Property RefreshContactsCommand As New DelegateCommand(AddressOf OnFilterContacts)

    ''' <summary>
    ''' The language is taken from the thread's current culture so that binding conversions format
    ''' values for that culture. The default ascending sort by Name stays until a column header is
    ''' clicked. XAML and bindings set ViewDocking through the dependency property and skip the CLR
    ''' setter, so the layout is applied here once the view is loaded.
    ''' </summary>
    Private Sub ContactCollectionView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        Me.ContactsList.Items.SortDescriptions.Add(New SortDescription With {.PropertyName = "Name", .Direction = ListSortDirection.Ascending})
        UpdateDockingLayout()
    End Sub

    Public Enum ViewDockingEnum
        Left
        Top
    End Enum
    ''' <summary>
    ''' Changes that arrive through SetValue directly, such as bindings or styles, do not rebuild
    ''' the grid. Only the CLR setter below and the Loaded handler call UpdateDockingLayout.
    ''' </summary>
    Public Shared ReadOnly ViewDockingProperty As DependencyProperty = DependencyProperty.Register(
            "ViewDocking",
            GetType(ViewDockingEnum),
            GetType(ContactCollectionView),
            New PropertyMetadata(Nothing))
    Public Property ViewDocking As ViewDockingEnum
        Get
            Return Me.GetValue(ViewDockingProperty)
        End Get
        Set
            Me.SetValue(ViewDockingProperty, value)
            UpdateDockingLayout()
        End Set
    End Property

    Public Shared ReadOnly IsEditableProperty As DependencyProperty = DependencyProperty.Register(
            "IsEditable",
            GetType(Boolean),
            GetType(ContactCollectionView),
            New PropertyMetadata(Nothing))
    Public Property IsEditable As Boolean
        Get
            Return Me.GetValue(IsEditableProperty)
        End Get
        Set
            Me.SetValue(IsEditableProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This field mirrors the ViewModel dependency property so that Handles
    ''' _ViewModel.PropertyChanged can subscribe. Assigning a WithEvents field unhooks the previous
    ''' view model and hooks the new one.
    ''' </summary>
    Private WithEvents _ViewModel As ContactCollectionViewModel
    Public Shared ReadOnly ViewModelProperty As DependencyProperty = DependencyProperty.Register(
            "ViewModel",
            GetType(ContactCollectionViewModel),
            GetType(ContactCollectionView),
            New PropertyMetadata(AddressOf ViewModelChangedCallback))
    ''' <summary>
    ''' Runs on every change of ViewModel, including changes from bindings, and keeps _ViewModel in
    ''' step with the property.
    ''' </summary>
    Private Shared Sub ViewModelChangedCallback(ByVal d As DependencyObject,
                                    ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim view As ContactCollectionView = CType(d, ContactCollectionView)
        If view IsNot Nothing Then
            view._ViewModel = view.ViewModel
        End If
    End Sub
    Public Property ViewModel As ContactCollectionViewModel
        Get
            Return GetValue(ViewModelProperty)
        End Get
        Set(value As ContactCollectionViewModel)
            SetValue(ViewModelProperty, value)
        End Set
    End Property

#End Region

#Region " ComboBox Filter"
    ''' <summary>
    ''' Pressing Enter in the find box applies the typed text as the filter.
    ''' </summary>
    Private Sub ComboBox_KeyUp(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            OnFilterContacts()
        End If
    End Sub

    ''' <summary>
    ''' Central entry point for filtering, used by the Enter key, the drop-down closing, a category
    ''' selection and the refresh command. Blank or whitespace-only text is replaced with "&lt;All
    ''' Contacts&gt;", both in the box and in the value sent to the view model. For example, "  " is
    ''' sent as "&lt;All Contacts&gt;".
    ''' </summary>
    Private Sub OnFilterContacts()
        If Me.FindComboBox.Text.Trim = "" Then
            Me.FindComboBox.Text = "<All Contacts>"
        End If
        Me.ViewModel.FilterContactsCommand.Execute(Me.FindComboBox.Text)
    End Sub

    Private Sub FindComboBox_DropDownClosed(sender As Object, e As EventArgs)
        OnFilterContacts()
    End Sub

    ''' <summary>
    ''' Fires when a binding pushes new data into the tree, and expands the first top-level item.
    ''' ContainerFromIndex gives Nothing while containers are not yet generated, which is why the
    ''' result is checked before use.
    ''' </summary>
    Private Sub ContactCategoriesTreeView_TargetUpdated(sender As Object, e As DataTransferEventArgs) Handles ContactCategoriesTreeView.TargetUpdated
        If Me.ContactCategoriesTreeView?.Items IsNot Nothing Then
            If Me.ContactCategoriesTreeView.HasItems Then
                Dim container = Me.ContactCategoriesTreeView.ItemContainerGenerator.ContainerFromIndex(0)
                Dim tview As TreeViewItem = CType(container, TreeViewItem)
                If tview IsNot Nothing Then
                    tview.IsExpanded = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The new selection is stored before filtering so that the filter runs against the category
    ''' just chosen.
    ''' </summary>
    Private Sub ContactCategoriesTreeView_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Me.ViewModel.SelectedCategory = e.NewValue
        OnFilterContacts()
    End Sub

    ''' <summary>
    ''' Clearing first stops row and column definitions from piling up when this runs again, from
    ''' Loaded and from the setter. Only ViewContactsGrid is placed here.
    ''' </summary>
    Private Sub UpdateDockingLayout()

        Me.ViewGrid.ColumnDefinitions.Clear()
        Me.ViewGrid.RowDefinitions.Clear()

        ' Left layout has one star row and three columns. The first is auto width clamped to
        ' 220–550 px, the second is auto, and the third is star with a 220 px minimum, which holds
        ' the contacts grid.
        If Me.ViewDocking = ViewDockingEnum.Left Then
            Me.ViewGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})

            Me.ViewGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto), .MinWidth = 220, .MaxWidth = 550})
            Me.ViewGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto)})
            Me.ViewGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star), .MinWidth = 220})

            Grid.SetRow(Me.ViewContactsGrid, 0)
            Grid.SetColumn(Me.ViewContactsGrid, 2)

        ElseIf Me.ViewDocking = ViewDockingEnum.Top Then
            Me.ViewGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Auto), .MinHeight = 100})
            Me.ViewGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Auto)})
            Me.ViewGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star), .MinHeight = 350})

            Me.ViewGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

            Grid.SetColumn(Me.ViewContactsGrid, 0)
            Grid.SetRow(Me.ViewContactsGrid, 2)
        End If
    End Sub
#End Region

#Region " Contact Commands"

    Public Property DeleteContactCommand As New DelegateCommand(Of FilteredContact)(AddressOf DeleteContact, AddressOf CanDeleteContact)
    ''' <summary>
    ''' A permission denial wins first. Otherwise deleting needs a selected contact.
    ''' </summary>
    Private Function CanDeleteContact(arg As FilteredContact) As Boolean
        If Me.ViewModel?.DirectoryDatabase?.CurrentUser?.DirectoryPermissions IsNot Nothing Then
            If Not Me.ViewModel.DirectoryDatabase.CurrentUser.DirectoryPermissions.CanEditContacts Then
                Return False
            End If
        End If
        Return arg IsNot Nothing
    End Function

    Public Property ExportContactAsVCardCommand As New DelegateCommand(Of FilteredContact)(AddressOf ExportContactAsVCard, AddressOf IsContactSelected)
    Public Property PrintContactCommand As New DelegateCommand(Of FilteredContact)(AddressOf PrintContactAsync, AddressOf IsContactSelected)
    Private Function IsContactSelected(arg As FilteredContact) As Boolean
        Return arg IsNot Nothing
    End Function

    ''' <summary>
    ''' Only SelectedContact changes matter here. HelperWpf is asked to raise the can-execute
    ''' notifications so controls bound to these commands re-evaluate with the new selection.
    ''' </summary>
    Private Sub _ViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _ViewModel.PropertyChanged
        Select Case e.PropertyName
            Case NameOf(ContactCollectionViewModel.SelectedContact)
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        End Select
    End Sub

    ''' <summary>
    ''' The last clicked header and its arrow adorner. Both are Nothing until the first header
    ''' click.
    ''' </summary>
    Private _ListViewSortCol As GridViewColumnHeader = Nothing
    Private _ListViewSortAdorner As SortAdorner = Nothing
    ''' <summary>
    ''' The header's Tag names the property to sort by. Clicking the same column while it is
    ''' ascending switches it to descending; any other click sorts ascending. For example, Name
    ''' clicked three times goes ascending, descending, then ascending. Clearing SortDescriptions
    ''' keeps a single sort column and also drops the default Name sort added on load.
    ''' </summary>
    Private Sub ContactsListColumnHeader_Click(sender As Object, e As RoutedEventArgs)
        Dim column As GridViewColumnHeader = CType(sender, GridViewColumnHeader)
        Dim field As String = column.Tag.ToString()

        If _ListViewSortCol IsNot Nothing Then
            AdornerLayer.GetAdornerLayer(_ListViewSortCol).Remove(_ListViewSortAdorner)
        End If

        Me.ContactsList.Items.SortDescriptions.Clear()

        Dim newDir As ListSortDirection = ListSortDirection.Ascending
        If (_ListViewSortCol Is column) AndAlso (_ListViewSortAdorner.Direction = newDir) Then
            newDir = ListSortDirection.Descending
        End If

        _ListViewSortCol = column
        _ListViewSortAdorner = New SortAdorner(_ListViewSortCol, newDir)
        AdornerLayer.GetAdornerLayer(_ListViewSortCol).Add(_ListViewSortAdorner)
        Me.ContactsList.Items.SortDescriptions.Add(New SortDescription(field, newDir))
    End Sub
#End Region

#Region " Category Commands"

    ''' <summary>
    ''' Asks for confirmation, deletes the category in the database, then removes it by reference
    ''' from the in-memory tree, starting at the root Categories(0). If the database call throws,
    ''' the tree is left unchanged and the error is reported.
    ''' </summary>
    Private Async Sub DeleteCategory(obj As Category)

        If obj Is Nothing Then
            Return
        End If
        If MessageBox.Show($"Do you want to delete the Category '{obj.Description}' ?",
                               GetApplicationTitle(),
                               MessageBoxButton.YesNo,
                               MessageBoxImage.Question) <> MessageBoxResult.Yes Then

            Return
        End If

        Try
            Await Me.ViewModel.DirectoryDatabase.DeleteCategoryAsync(obj, silentMode:=False)
            Me.ViewModel.RemoveCategory(Me.ViewModel.Categories(0), obj.Reference)

        Catch ex As Exception
            ReportError($"deleting the Category '{obj.Description}'", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an unsaved duplicate. The full contact is read, then given a new GUID and current UTC
    ''' create and modified times so it is treated as a new record. Its name becomes "Copy of " plus
    ''' the original, e.g. "Copy of Ann". Nothing is saved here; the copy goes to the host through
    ''' OpenNewContact with reference 0.
    ''' </summary>
    Private Async Sub OnCopyContact(obj As FilteredContact)
        If obj IsNot Nothing Then
            Dim c = Await Me.ViewModel.DirectoryDatabase.ReadContactAsync(obj.Reference, silentMode:=False)
            If c Is Nothing Then Return
            c.Reference = 0     'New Contact
            c.GUID = Guid.NewGuid
            c.LastModifiedDateUtc = Now.ToUniversalTime
            c.CreateDateUtc = Now.ToUniversalTime
            c.Name = $"Copy of {c.Name}"
            RaiseEvent OpenNewContact(Me, New DirectoryEventArgs(c, c.Reference))
        End If
    End Sub

    ''' <summary>
    ''' The input box starts with the current description. A cancelled dialog leaves the category
    ''' untouched.
    ''' </summary>
    Private Async Sub RenameCategory(obj As Category)
        If obj Is Nothing Then Return
        Dim ib As New GoodInputbox
        Dim ip As New GoodInputBoxParams
        ib.Parameters = ip
        ib.PromptText = "What do you want to rename the Category to ?"
        ib.Title = "Rename Category"
        ib.AnswerText = obj.Description
        If ib.ShowDialog Then
            ' The description changes only when the dialog is confirmed, and goes back when the
            ' save fails.
            Dim oldDescription As String = obj.Description
            obj.Description = ib.AnswerText
            If Not Await Me.ViewModel.RenameCategoryAsync(obj) Then obj.Description = oldDescription
        End If
    End Sub

    ''' <summary>
    ''' The argument is the parent category. The child takes the parent's Reference as
    ''' ParentReference and sits one indent level deeper, so a parent at level 1 gives a child at
    ''' level 2. The child joins the parent's collection only when the view model returns a
    ''' non-Nothing saved category.
    ''' </summary>
    Private Async Sub CreateNewCategory(obj As Category)

        If obj IsNot Nothing Then
            Dim ib As New GoodInputbox
            Dim ip As New GoodInputBoxParams
            ib.Parameters = ip
            ib.PromptText = "What do you want to call the new Category ?"
            ib.Title = "Create Category"
            ib.AnswerText = "Untitled Category"

            If ib.ShowDialog Then
                Dim newVal As New Category With
                {
                    .ParentReference = obj.Reference,
                    .Description = ib.AnswerText,
                    .IndentLevel = obj.IndentLevel + 1
                }

                newVal = Await Me.ViewModel.AddNewCategoryAsync(newVal)
                If newVal IsNot Nothing Then
                    obj.Categories.Add(newVal)
                    Dim TVI As TreeViewItem = TryCast(Me.ContactCategoriesTreeView.SelectedItem, TreeViewItem)
                    If TVI IsNot Nothing Then
                        TVI.IsExpanded = True
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region " Local Helper Commands"

    ''' <summary>
    ''' Reads the full contact for the selected list entry. The host is told only when the read
    ''' returns a contact.
    ''' </summary>
    Private Async Sub OnOpenContact(obj As FilteredContact)
        Dim c = Await Me.ViewModel.DirectoryDatabase.ReadContactAsync(obj.Reference, silentMode:=False)
        If c IsNot Nothing Then
            RaiseEvent OpenContact(Me, New DirectoryEventArgs(c, obj.Reference))
        End If
    End Sub

    ''' <summary>
    ''' Reacts only when the double-click source is a list item whose content is a FilteredContact.
    ''' Clicks elsewhere in the list do nothing.
    ''' </summary>
    Private Async Sub ContactItem_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim item = TryCast(e.Source, ListViewItem)
        If item IsNot Nothing Then
            Dim FC = TryCast(item.Content, FilteredContact)
            If FC IsNot Nothing Then
                Dim Contact = Await Me.ViewModel.DirectoryDatabase.ReadContactAsync(FC.Reference, silentMode:=False)
                If Contact IsNot Nothing Then
                    RaiseEvent ContactDoubleClicked(Me, New DirectoryEventArgs(Contact, FC.Reference))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A contact with AllowLogin counts as a user, so deleting it also needs CanEditUsers, but only
    ''' when permissions are loaded. After confirmation, the entry leaves FilteredContacts only if
    ''' the database reports success.
    ''' </summary>
    Private Async Sub DeleteContact(obj As FilteredContact)
        If obj IsNot Nothing Then

            If Me.ViewModel.DirectoryDatabase?.CurrentUser?.DirectoryPermissions IsNot Nothing Then
                If obj.AllowLogin Then
                    If Not Me.ViewModel.DirectoryDatabase.CurrentUser.DirectoryPermissions.CanEditUsers Then
                        MessageBox.Show("You do not have the correct permissions to delete Users from the Directory",
                                         GetApplicationTitle(),
                                         MessageBoxButton.OK,
                                         MessageBoxImage.Exclamation)
                        Return
                    End If
                End If
            End If

            If MessageBox.Show($"Do you want to delete the Contact '{obj.Name}' ?",
                               GetApplicationTitle(),
                               MessageBoxButton.YesNo,
                               MessageBoxImage.Question) <> MessageBoxResult.Yes Then

                Return
            End If

            Try
                If Await Me.ViewModel.DirectoryDatabase.DeleteContactAsync(obj.Reference, silentMode:=False) Then
                    Me.ViewModel.FilteredContacts.Remove(obj)
                End If
            Catch ex As Exception
                ReportError($"deleting the Contact '{obj.Name}'", ex, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Suggests "&lt;name&gt;.vcf" and adds the extension if missing. The dialog checks that the
    ''' path exists and asks before overwriting. The contact is read only after the dialog is
    ''' confirmed, and the file is written only when the vCard text is not blank. Errors are
    ''' reported with the chosen file name.
    ''' </summary>
    Private Async Sub ExportContactAsVCard(obj As FilteredContact)
        If obj IsNot Nothing Then
            Dim SFD As New SaveFileDialog

            SFD.Title = "Export to vCard file"

            ' Set filter options and filter index.
            SFD.Filter = "vCard files (*.vcf)|*.vcf|All files (*.*)|*.*"

            SFD.FileName = $"{obj.Name}.vcf"
            SFD.FilterIndex = 0
            SFD.CheckPathExists = True
            SFD.AddExtension = True
            SFD.OverwritePrompt = True

            ' Call the ShowDialog method to show the dialog box.
            If SFD.ShowDialog Then
                Try
                    Dim Contact = Await Me.ViewModel.DirectoryDatabase.ReadContactAsync(obj.Reference, silentMode:=False)
                    Dim vCard = Contact.GetVCard

                    If Not String.IsNullOrWhiteSpace(vCard) Then
                        System.IO.File.WriteAllText(SFD.FileName, vCard)
                    End If

                Catch ex As Exception
                    ReportError($"exporting the Contact to '{SFD.FileName}'", ex, False)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The dialog is limited to a single page, with page-range choices turned off. The contact is
    ''' read after the dialog is confirmed, and its paginator is built with the directory database.
    ''' Print errors go to the debug log instead of a message box, and the EnterMethod2 and
    ''' ExitMethod2 calls bracket the work for tracing.
    ''' </summary>
    Private Async Sub PrintContactAsync(obj As FilteredContact)

        If obj IsNot Nothing Then
            EnterMethod2(DebugMode.Normal, "", "PrintContactAsync", "D:\Developer\Repos\Directory5\Directory5\ContactCollection\View\ContactCollectionView.xaml.vb", 432)

            Dim PD As New PrintDialog
            PD.CurrentPageEnabled = False
            PD.MinPage = 1
            PD.MaxPage = 1
            PD.SelectedPagesEnabled = False
            PD.UserPageRangeEnabled = False

            If PD.ShowDialog Then
                Dim Contact = Await Me.ViewModel.DirectoryDatabase.ReadContactAsync(obj.Reference, silentMode:=False)
                Try
                    With Await Contact.GetPrintDocumentPaginator(Me.ViewModel.DirectoryDatabase)
                        PD.PrintDocument(.Paginator, .Title)
                    End With
                Catch ex As Exception
                    AppendException(___BRDebug.DebugMode, ex)
                End Try
            End If

            ExitMethod2(DebugMode.Normal, "", "PrintContactAsync", "D:\Developer\Repos\Directory5\Directory5\ContactCollection\View\ContactCollectionView.xaml.vb", 458)
        End If
    End Sub
#End Region


End Class
