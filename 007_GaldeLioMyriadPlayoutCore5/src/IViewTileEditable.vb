Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' A View Tile that is editable
''' </summary>
Public Interface IViewTileEditable
    Inherits IViewTileStation
    Inherits IViewTileDatabase

    Class EditItemEventArgs
        Inherits System.EventArgs

        Public Item As Object

        Public Sub New(item As Object)
            MyBase.New()

            Me.Item = item
        End Sub

    End Class

    Class EditMediaIdEventArgs
        Inherits EditItemEventArgs

        Public Sub New(id As Integer)
            MyBase.New(id)
        End Sub

        Public ReadOnly Property MediaId As Integer
            Get
                ' Item is a public writable field, so a handler may replace it. Any value that is
                ' not an Integer, including Nothing, reads as 0 instead of throwing.
                If TypeOf Item Is Integer Then Return CType(Item, Integer)
                Return 0
            End Get
        End Property
    End Class

    Class PublishItemEventArgs
        Inherits EditItemEventArgs

        Public Sub New(itemViewModel As MediaItemViewModel)
            MyBase.New(itemViewModel)
        End Sub

    End Class

    Class ImportFilesEventArgs
        Inherits EditItemEventArgs

        ''' <summary>
        ''' Stores 0, so StartMediaId reads 0 and FilesToImport starts empty.
        ''' </summary>
        Public Sub New()
            MyBase.New(0)
        End Sub

        ''' <summary>
        ''' Each name becomes a details object with only Filename set. The input order is kept and
        ''' duplicates are not removed; no files (Nothing) leaves FilesToImport empty.
        ''' </summary>
        Public Sub New(startMediaId As Integer, files As List(Of String))
            MyBase.New(startMediaId)
            If files IsNot Nothing Then FilesToImport.AddRange(files.Select(Function(f) New MyriadMedia.ImportFileDetailsClass With {.Filename = f}))
        End Sub

        ''' <summary>The host runs its import wizard (starting at StartMediaId) instead of importing FilesToImport.</summary>
        Public Property UseImportWizard As Boolean

        Public ReadOnly Property StartMediaId As Integer
            Get
                If TypeOf Item Is Integer Then Return CType(Item, Integer)
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The list is created once per instance and never replaced. The property is read-only, but
        ''' handlers may still add to or clear the list.
        ''' </summary>
        Private _FilesToImport As New List(Of MyriadMedia.ImportFileDetailsClass)
        Public ReadOnly Property FilesToImport As List(Of MyriadMedia.ImportFileDetailsClass)
            Get
                Return _FilesToImport
            End Get
        End Property

    End Class

    Event RecordItem(sender As IViewTileEditable, e As EditMediaIdEventArgs)
    Event EditItem(sender As IViewTileEditable, e As EditItemEventArgs)
    Event ImportFiles(sender As IViewTileEditable, e As ImportFilesEventArgs)
    Event PublishItem(sender As IViewTileEditable, e As PublishItemEventArgs)

End Interface
