Imports System.Data.SqlClient
Imports System.Transactions
Imports System.ComponentModel
Imports Prism.Commands
Imports Newtonsoft.Json
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Elections
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Common5

Namespace Schedule

    Partial Public Class Storage
        Implements INotifyPropertyChanged


    End Class

    ''' <summary>
    ''' Information about an item's relative weighting against others, by item type and item category
    ''' </summary>
    Public Class AttributeWeighting
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Protected Friend, so both subclasses and code in the same assembly can raise notices.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
        End Sub

#Region "INPC elements"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region


        Public Property ItemType As MediaItemTypes


        Public Property ItemCategory As Integer


#Region "Weighting"
        ''' <summary>
        ''' Weighting for Attribute by item type and item category
        ''' </summary>
        ''' <returns></returns>
        Public Property Weighting As Integer
            Get
                Return _Weighting
            End Get
            Set(value As Integer)
                ' Raise the change notice only when the value really changes. Clearing a weighting
                ' that is already zero therefore sends no notice to the screen.
                If _Weighting.Equals(value) = False Then
                    _Weighting = value
                    NotifyPropertyChanged("Weighting")
                End If

            End Set
        End Property
        ''' <summary>
        ''' Weighting for Attribute by item type and item category numerator
        ''' </summary>
        Private _Weighting As Integer

        ''' <summary>
        ''' Command for Split UI to clear (set to zero) the weightings for the weighting in question
        ''' </summary>
        ''' <remarks></remarks>
        <JsonIgnore()>
        Public ReadOnly Property ClearWeightingCommand As DelegateCommand = New DelegateCommand(AddressOf ClearWeighting)

        ''' <summary>
        ''' Clear weighting by assigning it a value of zero
        ''' </summary>
        ''' <see cref="AttributeWeighting.IsVisible"></see>
        Private Sub ClearWeighting()
            ' Go through the property rather than the field so that the change notice still
            ' reaches the Split UI.
            Me.Weighting = 0
        End Sub

        ''' <summary>
        ''' Restriction on the shared aspect of Weighting for an Attribute weighting entry
        ''' </summary>
        Public ReadOnly Property MaxAllowedWeighting As Integer = 100

#End Region

        ''' <summary>
        ''' The station attribute that this weighting applies to
        ''' </summary>
        <JsonIgnore()>
        Public Property AttributeInfo As GaldeLio.MyriadMediaEngineCore5.StationAttribute

        ''' <summary>
        ''' Count of items of this type and category
        ''' </summary>
        <JsonIgnore()>
        Public Property ItemCount As Integer
        ''' <summary>
        ''' Average length of items of this type and category
        ''' </summary>
        <JsonIgnore()>
        Public Property AverageLength As TimeSpan

        ''' <summary>
        ''' True if AttributeInfo is <> Nothing or ItemCount > 0
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <JsonIgnore()>
        Public ReadOnly Property IsVisible As Boolean
            Get
                ' A known attribute makes the entry visible even when it has no items. Without
                ' one, it shows only if ItemCount is above zero.
                Return If(Not AttributeInfo Is Nothing, True, ItemCount > 0)
            End Get
        End Property

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Base information on how many attributes appear in the other record
        ''' </summary>
        Public Sub New(itemType As MediaItemTypes, category As Integer, averageLength As TimeSpan)
            ' Weighting stays 0 and ItemCount stays 0 here, so IsVisible is false until
            ' AttributeInfo or ItemCount is set.
            Me.ItemType = itemType
            Me.ItemCategory = category
            Me.AverageLength = averageLength
        End Sub

        ''' <summary>
        ''' Base information on how many attributes appear in the other record
        ''' </summary>
        Public Sub New(itemType As MediaItemTypes, category As Integer, averageLength As TimeSpan, weighting As Integer)
            Me.ItemType = itemType
            Me.ItemCategory = category
            Me.AverageLength = averageLength
            ' The weighting is stored as given, with no check against MaxAllowedWeighting.
            Me.Weighting = weighting
        End Sub

        Public Overrides Function ToString() As String
            ' The description appears only when an attribute is attached. For example, category 3
            ' with weighting 40 and no attribute gives "<type> Category 3, Weighting: 40".
            Return If(Not AttributeInfo Is Nothing,
                      $"{ItemType.ToString} Category {ItemCategory} ('{AttributeInfo.Description}'), Weighting: {Weighting}",
                      $"{ItemType.ToString} Category {ItemCategory}, Weighting: {Weighting}")
        End Function

    End Class

End Namespace
