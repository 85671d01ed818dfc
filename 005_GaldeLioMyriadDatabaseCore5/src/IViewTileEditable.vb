Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Interface for an editable view tile page that allows editing of items
''' </summary>
Public Interface IViewTileEditable
  Inherits IViewTileStation
  Inherits IViewTileDatabase

  ''' <summary>
  ''' Handlers get the raising tile as sender. Each event's arguments carry the item to act on.
  ''' </summary>
  Event EditItem(sender As IViewTileEditable, e As EditItemEventArgs)
  Event RecordItem(sender As IViewTileEditable, e As EditMediaIdEventArgs)
  Event PublishItem(sender As IViewTileEditable, e As PublishItemEventArgs)
  Event ImportFiles(sender As IViewTileEditable, e As ImportFilesEventArgs)

#Region "EventArgs"

  ''' <summary>
  ''' Item is untyped. Derived classes store either an Integer id or an object in it, and expose
  ''' typed read-only views of that value.
  ''' </summary>
  Class EditItemEventArgs
    Inherits EventArgs

    Public Item As Object

    Public Sub New(item As Object)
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
        ' Only a boxed Integer is returned. Any other value in Item, including Nothing, reads as
        ' 0.
        If TypeOf Item Is Integer Then
          Return Item
        End If
        Return 0
      End Get
    End Property


    ''' <summary>
    ''' Defaults to FullEdit unless the raiser sets another mode before raising the event.
    ''' </summary>
    Public EditType As EditMediaTypeEnum = EditMediaTypeEnum.FullEdit
    Public RelatedIds As List(Of Integer)
  End Class

  Class EditScheduleElementEventArgs
    Inherits EditItemEventArgs

    Public Sub New(item As Schedule.IScheduleElement)
      MyBase.New(item)
    End Sub

    Public ReadOnly Property SchedulerElement As Schedule.IScheduleElement
      Get
        ' Returns Nothing whenever Item holds anything other than a schedule element.
        If TypeOf Item Is Schedule.IScheduleElement Then
          Return Item
        End If
        Return Nothing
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

    Public Sub New()
      ' The parameterless form stores 0 in Item, so StartMediaId reads 0 and FilesToImport
      ' starts empty.
      MyBase.New(0)
    End Sub


    Public Sub New(startMediaId As Integer, files As List(Of String))
      MyBase.New(startMediaId)
      ' A Nothing list leaves FilesToImport empty. Each path becomes one ImportFileDetailsClass
      ' with only Filename set.
      If files IsNot Nothing Then
        FilesToImport.AddRange(files.Select(Function(f) New MyriadMedia.ImportFileDetailsClass() With {.Filename = f}))
      End If
    End Sub

    Public ReadOnly Property StartMediaId As Integer
      Get
        ' Reads 0 unless Item holds an Integer.
        If TypeOf Item Is Integer Then
          Return Item
        End If
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' List of file full paths
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property FilesToImport As List(Of MyriadMedia.ImportFileDetailsClass) = New List(Of MyriadMedia.ImportFileDetailsClass)

    ''' <summary>
    ''' If set then the ItemType will be over-ridden when used with new media item
    ''' </summary>
    ''' <returns></returns>
    Public Property ForceItemType As MediaItemTypes?

    ''' <summary>
    ''' If set then this category will be over-ridden when used with new media item
    ''' </summary>
    ''' <returns></returns>
    Public Property ForceCategoryAttribute As StationAttribute

    ''' <summary>
    ''' If set then this schedule inhibited flag will be used to new media item
    ''' </summary>
    ''' <returns></returns>
    Public Property ForceSchedulingInhibited As Boolean?

    ''' <summary>
    ''' If set then the import wizard processes will be used
    ''' </summary>
    ''' <returns></returns>
    Public Property UseImportWizard As Boolean

  End Class

#End Region


End Interface
