Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.MyriadDatabaseCore5

Namespace MediaImportWizard

    ''' <summary>
    ''' A file queued for import: the settings read for it (SourceSettings: from its tags, or its row
    ''' of a list file, with the cells that could not be read in ParseErrors), the settings it will be
    ''' imported with (DestSettings), whether that overwrites an existing media item, and its status.
    ''' </summary>
    Public Class MediaImportItem
        Implements INotifyPropertyChanged

        Public Enum StatusEnum
            OK
            ParseErrors
            FileNotFound
            ImportFailed
        End Enum

        Public Sub New(filePath As String)
            Me.FilePath = filePath
        End Sub

        ''' <summary>The file's full path.</summary>
        Public ReadOnly Property FilePath As String

        ''' <summary>The file's name, as the list shows it.</summary>
        Public ReadOnly Property Filename As String
            Get
                Return Path.GetFileName(FilePath)
            End Get
        End Property

        Public Property SourceSettings As New MediaImportItemSettings
        Public Property DestSettings As New MediaImportItemSettings

        Private _Status As StatusEnum
        Public Property Status As StatusEnum
            Get
                Return _Status
            End Get
            Set(value As StatusEnum)
                If _Status = value Then Return
                _Status = value
                NotifyPropertyChanged("Status")
            End Set
        End Property

        Private _WillOverwrite As Boolean
        ''' <summary>The destination media id already holds an item, which the import replaces.</summary>
        Public Property WillOverwrite As Boolean
            Get
                Return _WillOverwrite
            End Get
            Set(value As Boolean)
                If _WillOverwrite = value Then Return
                _WillOverwrite = value
                NotifyPropertyChanged("WillOverwrite")
            End Set
        End Property

        Public ReadOnly Property ParseErrors As New List(Of ParseError)

        Public ReadOnly Property HasParseErrors As Boolean
            Get
                Return ParseErrors.Count > 0
            End Get
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

    End Class

End Namespace
