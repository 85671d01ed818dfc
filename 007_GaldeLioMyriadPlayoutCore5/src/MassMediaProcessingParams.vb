''' <summary>
''' Collects the settings for a mass processing run: four on/off switches, one per processing
''' action, and the list of media view models to process. Each switch setter raises its own change
''' and then a HasOptionsSet change, because HasOptionsSet is computed and has no setter of its own
''' to announce it. A bound listener therefore re-reads the derived flag every time any switch
''' flips.
''' </summary>
Public Class MassMediaProcessingParams
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Property changed"

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' The first two switches are initialised explicitly, but all four start False, since the last
    ''' two take the Boolean default.
    ''' </summary>
    Private _NormaliseMedia As Boolean = False
    Private _GeneratePeakFiles As Boolean = False
    Private _AutoExtro As Boolean
    Private _WriteMetadataToFile As Boolean
    ''' <summary>
    ''' Items starts as an empty list rather than Nothing, so callers can add to it without creating
    ''' it first.
    ''' </summary>
    Private _Items As New List(Of MyriadDatabaseCore5.MediaItemViewModel)

#End Region

    Public Property NormaliseMedia As Boolean
        Get
            Return Me._NormaliseMedia
        End Get
        Set(ByVal value As Boolean)
            If Not Me._NormaliseMedia.Equals(value) Then
                Me._NormaliseMedia = value
                NotifyPropertyChanged("NormaliseMedia")
                ' HasOptionsSet is raised after the switch's own name, so a listener sees the
                ' switch change before the derived flag.
                NotifyPropertyChanged("HasOptionsSet")
            End If
        End Set
    End Property

    Public Property GeneratePeakFiles As Boolean
        Get
            Return Me._GeneratePeakFiles
        End Get
        Set(ByVal value As Boolean)
            If Not Me._GeneratePeakFiles.Equals(value) Then
                Me._GeneratePeakFiles = value
                NotifyPropertyChanged("GeneratePeakFiles")
                NotifyPropertyChanged("HasOptionsSet")
            End If
        End Set
    End Property

    Public Property AutoExtro As Boolean
        Get
            Return Me._AutoExtro
        End Get
        Set(ByVal value As Boolean)
            If Not Me._AutoExtro.Equals(value) Then
                Me._AutoExtro = value
                NotifyPropertyChanged("AutoExtro")
                NotifyPropertyChanged("HasOptionsSet")
            End If
        End Set
    End Property

    Public Property WriteMetadataToFile As Boolean
        Get
            Return Me._WriteMetadataToFile
        End Get
        Set(ByVal value As Boolean)
            If Not Me._WriteMetadataToFile.Equals(value) Then
                Me._WriteMetadataToFile = value
                NotifyPropertyChanged("WriteMetadataToFile")
                NotifyPropertyChanged("HasOptionsSet")
            End If
        End Set
    End Property

    Public Property Items As List(Of MyriadDatabaseCore5.MediaItemViewModel)
        Get
            Return Me._Items
        End Get
        Set(ByVal value As List(Of MyriadDatabaseCore5.MediaItemViewModel))
            ' List does not override Equals, so this comparison is by reference: assigning a
            ' different list with the same contents still replaces the field and notifies.
            If Me._Items Is Nothing OrElse Not Me._Items.Equals(value) Then
                Me._Items = value
                NotifyPropertyChanged("Items")
            End If
        End Set
    End Property


    ''' <summary>
    ''' True if any switch is on, checked in order. With only AutoExtro set, the first two checks
    ''' fail and the third returns True. With all four off, it returns False.
    ''' </summary>
    Public ReadOnly Property HasOptionsSet As Boolean
        Get
            If Me.NormaliseMedia Then Return True
            If Me.GeneratePeakFiles Then Return True
            If Me.AutoExtro Then Return True
            If Me.WriteMetadataToFile Then Return True
            Return False
        End Get
    End Property

End Class
