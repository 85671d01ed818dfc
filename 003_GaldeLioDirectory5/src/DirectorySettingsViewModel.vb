' Loads a directory's settings from its database into a DirectorySettings model and keeps an
' IsEdited flag that marks the screen as changed. The constructor opens a connection from the
' directory database's own connection settings, reads the settings into the model and disposes the
' connection. WithEvents handlers on the model and on the security-group collection set IsEdited
' to True on any model property change, any add or remove in the collection, and any item property
' change relayed by the collection. Deleted group view models are kept in a separate list.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports GaldeLio.Common5

Public Class DirectorySettingsViewModel
    Implements INotifyPropertyChanged


    'Thanks to MVVM Light Toolkit for this notation
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _DeletedSecurityGroups As New List(Of SecurityGroupViewModel)

    Public ReadOnly Property DeletedSecurityGroups() As List(Of SecurityGroupViewModel)
        Get
            Return Me._DeletedSecurityGroups
        End Get
    End Property

    Private _IsEdited As Boolean
    Public Property IsEdited() As Boolean
        Get
            Return Me._IsEdited
        End Get
        Set(ByVal value As Boolean)
            If Not Me._IsEdited.Equals(value) Then
                Me._IsEdited = value
                Me.NotifyPropertyChanged("IsEdited")
            End If
        End Set
    End Property

    Public Sub New(ByVal directoryDb As DirectoryDatabase)
        Me.DirectoryDatabase = directoryDb
        ' Assigning through the Model property replaces the field-initialised instance, and
        ' because _Model is WithEvents, the PropertyChanged handler moves to the new object.
        Me.Model = New DirectorySettings
        ' Using disposes the connection after the read, including when the read throws.
        Using connection = directoryDb.SqlConnectionSettings.GetDatabaseConnection(directoryDb.DatabaseName, False)
            ' If reading the settings raises PropertyChanged on the model, IsEdited is already
            ' True when construction ends.
            DirectoryDatabase.ReadSettingsFromConnection(Me.Model, connection)
        End Using
    End Sub

    Private Sub _SecurityGroups_CollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs) Handles _SecurityGroups.CollectionChanged
        IsEdited = True
    End Sub

    ''' <summary>
    ''' This event comes from TrulyObservableCollection and relays a property change inside one of
    ''' its items, so editing an existing group also marks the screen as edited.
    ''' </summary>
    Private Sub _SecurityGroups_ItemPropertyChangedEvent(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles _SecurityGroups.ItemPropertyChangedEvent
        IsEdited = True
    End Sub

    Private Sub _Model_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles _Model.PropertyChanged
        IsEdited = True
    End Sub

    Private _DirectoryDatabase As DirectoryDatabase
    Public Property DirectoryDatabase() As DirectoryDatabase
        Get
            Return Me._DirectoryDatabase
        End Get
        Set(ByVal value As DirectoryDatabase)
            Me._DirectoryDatabase = value
            ' Passing Nothing as the property name tells WPF bindings that every property may have
            ' changed. This setter notifies on every assignment, with no equality check.
            Me.NotifyPropertyChanged(Nothing)
        End Set
    End Property


    Private WithEvents _Model As New DirectorySettings
    Public Property Model() As DirectorySettings
        Get
            Return Me._Model
        End Get
        Set(ByVal value As DirectorySettings)
            If Me._Model Is Nothing OrElse Not Me._Model.Equals(value) Then
                Me._Model = value
                Me.NotifyPropertyChanged("Model")
            End If
        End Set
    End Property

    Private WithEvents _SecurityGroups As New TrulyObservableCollection(Of SecurityGroupViewModel)
    Public Property SecurityGroups() As TrulyObservableCollection(Of SecurityGroupViewModel)
        Get
            Return Me._SecurityGroups
        End Get
        Set(ByVal value As TrulyObservableCollection(Of SecurityGroupViewModel))
            ' Replacing the collection rewires the WithEvents handlers to the new one, but the
            ' swap itself only notifies and does not set IsEdited.
            If Me._SecurityGroups Is Nothing OrElse Not Me._SecurityGroups.Equals(value) Then
                Me._SecurityGroups = value
                Me.NotifyPropertyChanged("SecurityGroups")
            End If
        End Set
    End Property


End Class
