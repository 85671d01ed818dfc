Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports Prism.Commands

''' <summary>
''' The category tree and the filtered contact list shown by ContactCollectionView.
''' </summary>
Public Class ContactCollectionViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>The text of the find box that stands for no search text.</summary>
    Private Const ALL_CONTACTS_TEXT As String = "<All Contacts>"

    Public Sub New(directoryDb As DirectoryDatabase)
        Me.DirectoryDatabase = directoryDb
        FilterContactsCommand = New DelegateCommand(Of String)(AddressOf FilterContacts)
    End Sub

    Public ReadOnly Property DirectoryDatabase As DirectoryDatabase

    ''' <summary>Holds one root category, reference 0, whose children are the stored categories.</summary>
    Public ReadOnly Property Categories As New ObservableCollection(Of Category)

    Public ReadOnly Property FilteredContacts As New ObservableCollection(Of FilteredContact)

    Public ReadOnly Property FilterContactsCommand As DelegateCommand(Of String)

    Public ReadOnly Property IsInitialised As Boolean
        Get
            Return _IsInitialised
        End Get
    End Property
    Private _IsInitialised As Boolean

    Public Property SelectedCategory As Category
        Get
            Return _SelectedCategory
        End Get
        Set(value As Category)
            If _SelectedCategory IsNot value Then
                _SelectedCategory = value
                NotifyPropertyChanged("SelectedCategory")
            End If
        End Set
    End Property
    Private _SelectedCategory As Category

    Public Property SelectedContact As FilteredContact
        Get
            Return _SelectedContact
        End Get
        Set(value As FilteredContact)
            If _SelectedContact IsNot value Then
                _SelectedContact = value
                NotifyPropertyChanged("SelectedContact")
            End If
        End Set
    End Property
    Private _SelectedContact As FilteredContact

    Public Property OnlyShowUsers As Boolean
        Get
            Return _OnlyShowUsers
        End Get
        Set(value As Boolean)
            If _OnlyShowUsers <> value Then
                _OnlyShowUsers = value
                NotifyPropertyChanged("OnlyShowUsers")
            End If
        End Set
    End Property
    Private _OnlyShowUsers As Boolean

    ''' <summary>Reads the category tree and lists every contact.</summary>
    Public Async Function InitialiseAsync(silentMode As Boolean) As Task
        _IsInitialised = True
        Try
            Dim root As New Category With {.Reference = 0, .Description = ALL_CONTACTS_TEXT, .IsExpanded = True}
            For Each topCategory In Await DirectoryDatabase.ReadContactCategoriesAsync(silentMode)
                root.Categories.Add(topCategory)
            Next
            Categories.Clear()
            Categories.Add(root)
            Await FilterContactsAsync(ALL_CONTACTS_TEXT)
        Catch ex As Exception
            ReportError("reading the Directory contacts", ex, silentMode)
        End Try
    End Function

    Private Async Sub FilterContacts(searchText As String)
        Await FilterContactsAsync(searchText)
    End Sub

    ''' <summary>
    ''' Lists the contacts of the selected category and its sub-categories that match the search
    ''' text, only users when OnlyShowUsers is set.
    ''' </summary>
    Public Async Function FilterContactsAsync(searchText As String) As Task
        Dim params As New FilterContactsParams With {
            .SearchText = If(searchText = ALL_CONTACTS_TEXT, "", searchText),
            .SelectedCategory = SelectedCategory,
            .OnlyShowUsers = OnlyShowUsers
        }
        Dim found = Await DirectoryDatabase.ReadFilteredContactsAsync(params, False)
        FilteredContacts.Clear()
        For Each contact In found
            FilteredContacts.Add(contact)
        Next
    End Function

    ''' <summary>Removes the category with this reference from below parent, at any depth.</summary>
    Public Function RemoveCategory(parent As Category, reference As Integer) As Boolean
        Dim match = parent.Categories.FirstOrDefault(Function(c) c.Reference = reference)
        If match IsNot Nothing Then Return parent.Categories.Remove(match)
        Return parent.Categories.Any(Function(c) RemoveCategory(c, reference))
    End Function

    Public Async Function RenameCategoryAsync(theCategory As Category) As Task(Of Boolean)
        Try
            ' The root, reference 0, stands for all contacts and is no stored category: it keeps its text.
            If theCategory.Reference = 0 Then
                theCategory.Description = ALL_CONTACTS_TEXT
                Throw New DirectoryException("You cannot rename the root Category.")
            End If
            Await DirectoryDatabase.WriteContactCategoryAsync(theCategory, False)
            Return True
        Catch ex As Exception
            ReportError($"renaming the Category '{theCategory.Description}'", ex, False)
            Return False
        End Try
    End Function

    ''' <summary>Stores the new category; returns it with its reference, or Nothing on failure.</summary>
    Public Async Function AddNewCategoryAsync(newCategory As Category) As Task(Of Category)
        Try
            Return Await DirectoryDatabase.WriteContactCategoryAsync(newCategory, False)
        Catch ex As Exception
            ReportError($"creating the Category '{newCategory.Description}'", ex, False)
            Return Nothing
        End Try
    End Function

End Class
