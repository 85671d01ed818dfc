' Code-behind for a WPF dialog bound to one MediaImportItem, which it receives at construction and
' exposes through a change-notifying ImportItem property. On load the dialog adopts the current
' thread's culture and removes the window's control boxes, and OK closes it with a True result.
Imports System.ComponentModel
Imports System.Threading

Namespace MediaImportWizard

    Public Class MediaImportParseErrorsWindow
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Overloads Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#Region "Construction"

        Public Sub New(item As MediaImportItem)

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.ImportItem = item

        End Sub

#End Region ' Construction

#Region "Properties"

        Private _ImportItem As MediaImportItem

        Public Property ImportItem As MediaImportItem
            Get
                Return _ImportItem
            End Get
            Set(value As MediaImportItem)
                ' The first assignment always notifies; assigning an equal item again raises
                ' nothing.
                If _ImportItem Is Nothing OrElse Not _ImportItem.Equals(value) Then
                    _ImportItem = value
                    NotifyPropertyChanged("ImportItem")
                End If
            End Set
        End Property

#End Region ' Properties

#Region "Form"

        Private Sub MediaImportParseErrorsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
            ' WPF bindings format values with the element's Language, which defaults to en-US, so
            ' copying the thread culture here makes numbers and dates follow the user's regional
            ' settings.
            Me.Language = Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
            HelperWpf.RemoveWindowControlBoxes(Me)
        End Sub

        Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click

            ' Setting DialogResult closes a window opened with ShowDialog and makes that call
            ' return True.
            Me.DialogResult = True

        End Sub

#End Region ' Form

    End Class

End Namespace
