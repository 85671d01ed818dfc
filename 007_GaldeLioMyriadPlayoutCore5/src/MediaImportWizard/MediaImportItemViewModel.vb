' Wraps a MediaImportItem for display in the import wizard. It exposes read-only, display-ready
' values: status text, a sort key, overwrite text, a parse error summary, an icon and a rounded
' duration. The wrapped item is held WithEvents, so each of its PropertyChanged events is
' forwarded under the same name, and Status changes also announce Icon and StatusSort. Replacing
' Model raises a change with no property name, which tells WPF bindings to refresh every value.
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.MyriadMedia
Imports System.IO

Namespace MediaImportWizard

    <DebuggerDisplay("{Model.FilePath}")>
    Public Class MediaImportItemViewModel
        Implements INotifyPropertyChanged

#Region "Construction"

        Public Sub New(item As MediaImportItem)
            Me.Model = item
        End Sub

#End Region ' Construction

#Region "Properties"

        ''' <summary>
        ''' WithEvents rewires the handler whenever Model assigns a new item, so events from the
        ''' previous item stop arriving.
        ''' </summary>
        Private WithEvents _Model As MediaImportItem

        Public Property Model As MediaImportItem
            Get
                Return _Model
            End Get
            Set(value As MediaImportItem)
                If _Model Is Nothing OrElse
                            Not _Model.Equals(value) Then

                    _Model = value
                    NotifyPropertyChanged(Nothing)
                End If
            End Set
        End Property

        Public ReadOnly Property Filename As String
            Get
                Return _Model.Filename
            End Get
        End Property

        Public ReadOnly Property SourceSettings As MediaImportItemSettings
            Get
                Return _Model.SourceSettings
            End Get
        End Property

        Public ReadOnly Property DestSettings As MediaImportItemSettings
            Get
                Return _Model.DestSettings
            End Get
        End Property

        Public ReadOnly Property Status As String
            Get
                Return _Model.Status.ToString
            End Get
        End Property

        Public ReadOnly Property StatusSort As Integer
            Get
                ' OK items get 0 and any other status gets 1, so an ascending sort lists OK items
                ' first.
                Return If(_Model.Status = MediaImportItem.StatusEnum.OK, 0, 1)
            End Get
        End Property

        Public ReadOnly Property WillOverwrite As String
            Get
                Return If(_Model.WillOverwrite, "Y", "")
            End Get
        End Property

        Public ReadOnly Property WillOverwriteText As String
            Get
                ' Example: with DestSettings.MediaId 42 this reads "Media Id 42 will be
                ' overwritten"; if MediaId is Nothing, the number is left blank.
                Return If(_Model.WillOverwrite, String.Format("Media Id {0} will be overwritten", DestSettings.MediaId), "")
            End Get
        End Property

        Public ReadOnly Property HasParseErrors As Boolean
            Get
                Return _Model.HasParseErrors
            End Get
        End Property

        Public ReadOnly Property ParseErrors As List(Of ParseError)
            Get
                ' Builds a new list ordered by Column on every read, so adding or removing entries
                ' in it leaves the model's collection unchanged.
                Return (From pe In _Model.ParseErrors Order By pe.Column).ToList
            End Get
        End Property

        Public ReadOnly Property ParseErrorsText As String
            Get
                ' Example: a count of 1 gives "1 Parse Error", while counts of 0 and 3 give "0
                ' Parse Errors" and "3 Parse Errors".
                Return String.Format("{0} {1}", _Model.ParseErrors.Count, If(_Model.ParseErrors.Count = 1, "Parse Error", "Parse Errors"))
            End Get
        End Property

        Public ReadOnly Property Icon As ImageSource
            Get
                ' TryFindResource returns Nothing for a missing key, and TryCast gives Nothing for
                ' a resource that is not a BitmapImage, so the icon can be Nothing instead of
                ' throwing.
                Return If(_Model.Status = MediaImportItem.StatusEnum.OK,
                                    TryCast(Application.Current.TryFindResource("TickGreen16Icon"), BitmapImage),
                                    TryCast(Application.Current.TryFindResource("ExclamationRed32Image"), BitmapImage))
            End Get
        End Property

        Public ReadOnly Property Duration As TimeSpan?
            Get
                Dim result As TimeSpan

                ' A forced media length wins. Without one, a file with a .zip extension in any
                ' letter case yields Nothing, and any other file uses the source duration; both
                ' results go through RoundUpToSecond.
                If _Model.SourceSettings.ForceMediaLength Is Nothing Then
                    If Path.GetExtension(_Model.Filename).ToLower = ".zip" Then
                        Return Nothing
                    End If
                    result = RoundUpToSecond(_Model.SourceSettings.Duration)
                Else
                    result = RoundUpToSecond(_Model.SourceSettings.ForceMediaLength.Length)
                End If

                Return result

            End Get
        End Property

#End Region ' Properties

        ''' <summary>
        ''' Icon and StatusSort are derived from Status, so they are announced alongside it. The
        ''' original name is then forwarded so a binding to the same-named wrapper property
        ''' refreshes.
        ''' </summary>
        Private Sub _Model_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Model.PropertyChanged

            Select Case e.PropertyName

                Case "Status"
                    NotifyPropertyChanged("Icon")
                    NotifyPropertyChanged("StatusSort")

            End Select

            NotifyPropertyChanged(e.PropertyName)

        End Sub

#Region "INotifyPropertyChanged"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Overloads Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#End Region ' INotifyPropertyChanged

    End Class

End Namespace
