Imports System.Linq
Imports System.Windows
Imports System.Windows.Media
Imports System.Runtime.Serialization
Imports System.Xml.Linq
Imports GaldeLio.Common5.Xml

''' <summary>
''' represents an audio attribute instance within the database, where this ID is a unique ID specifying a
''' particular location such as a particular Section or Category
''' </summary>
''' <remarks>
''' NOTE: this class can be used to serialize data representing MediaItemLink attributes.
''' If more data needs to be stored in the future, New classes sharing the Common.Data.DBO.AudioAttributeBase
''' base class may be beneficial.
''' </remarks>
<DataContract>
Public Class ItemAttribute
    Implements IEquatable(Of ItemAttribute)

    ''' <summary>
    ''' the Station ID which should also relate to a client
    ''' </summary>
    ''' <returns></returns>
    <DataMember(EmitDefaultValue:=False, Order:=0)>
    Public Property StationId As Integer

    ''' <summary>
    ''' represents the attribute type ID
    ''' </summary>
    ''' <returns></returns>
    Private _AttributeType As AttributeTypeInfo.AttributesTypeEnum
    ''' <summary>
    ''' Carries no DataMember itself. Data contracts store it through AttributeTypeSerializer as
    ''' the integer member "Type".
    ''' </summary>
    Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        Get
            Return _AttributeType
        End Get
        Set(value As AttributeTypeInfo.AttributesTypeEnum)
            _AttributeType = value
        End Set
    End Property

    ''' Changed the internal name for this property to ensure backward compatibility
    ''' for existing XML file or serialized data.
    <DataMember(EmitDefaultValue:=False, Name:="Type", Order:=1)>
    Private Property AttributeTypeSerializer As Integer
        Get
            ' The data contract keeps the enum's numeric value while GetXml writes its name.
            ' Renumbering members breaks serialized data, and renaming them breaks XML.
            Return CInt(AttributeType)
        End Get
        Set(value As Integer)
            AttributeType = CType(value, AttributeTypeInfo.AttributesTypeEnum)
        End Set
    End Property

    ''' <summary>
    ''' represents the attribute number/Index relative to each attribute type - such as category 3, section 17
    ''' </summary>
    ''' <returns></returns>
    <DataMember(EmitDefaultValue:=False, Name:="Index", Order:=2)>
    Public Property AttributeIndex As Integer

    ''' <summary>
    ''' represents the ID for the actual Category or Section etc
    ''' </summary>
    ''' <returns></returns>
    <DataMember(EmitDefaultValue:=False, Name:="Number", Order:=3)>
    Public Property AttributeNumber As Integer

    ''' <summary>
    ''' represents the Level of this attribute where appropriate
    ''' </summary>
    ''' <returns></returns>
    <DataMember(EmitDefaultValue:=False, Name:="Level", Order:=4)>
    Public Property AttributeLevel As Integer

    Sub New()
    End Sub

    ''' <summary>
    ''' Level stays 0 here, which ToString leaves out and the data contract does not emit.
    ''' </summary>
    Sub New(newStationId As Integer, _
            newType As AttributeTypeInfo.AttributesTypeEnum, _
            newIndex As Integer, _
            newNumber As Integer)
        StationId = newStationId
        AttributeType = newType
        AttributeIndex = newIndex
        AttributeNumber = newNumber
    End Sub

    Sub New(newStationId As Integer, _
            newType As AttributeTypeInfo.AttributesTypeEnum, _
            newIndex As Integer, _
            newNumber As Integer, _
            newLevel As Integer)
        StationId = newStationId
        AttributeType = newType
        AttributeIndex = newIndex
        AttributeNumber = newNumber
        AttributeLevel = newLevel
    End Sub

    Public Function GetXml() As XElement
        Dim attributeX As New XElement("itemAttribute")
        attributeX.Add(New XAttribute("stationId", StationId))
        ' Type is written by name and index as an attribute, while number and level go into
        ' child elements. SetXml reads each from the same place.
        attributeX.Add(New XAttribute("type", AttributeType.ToString))
        attributeX.Add(New XAttribute("index", AttributeIndex.ToString))
        attributeX.Add(XmlFn.ToXElement(AttributeNumber, "number"))
        attributeX.Add(XmlFn.ToXElement(AttributeLevel, "level"))
        Return attributeX
    End Function

    ''' <summary>
    ''' Returns False only for Nothing, otherwise True even if no field could be read. Each
    ''' field is read on its own, so one bad value does not stop the rest.
    ''' </summary>
    Public Function SetXml(attributeX As XElement) As Boolean
        If (attributeX Is Nothing) Then Return False
        Try
            ' Val reads leading numerics and treats a missing attribute as 0, so an absent
            ' stationId sets 0. Val("3 4") gives 34 and CInt(17.5) gives 18. A value beyond
            ' Integer range throws and is swallowed, keeping the old StationId.
            StationId = CInt(Val(attributeX.@stationId))
        Catch
        End Try
        Try
            Dim result As AttributeTypeInfo.AttributesTypeEnum
            ' TryParse is case-sensitive and also accepts numeric strings, even ones no member
            ' defines. An unknown or missing name leaves AttributeType unchanged.
            If [Enum].TryParse(attributeX.@type, result) Then AttributeType = result
        Catch
        End Try
        Try
            AttributeIndex = CInt(Val(attributeX.@index))
        Catch
        End Try
        AttributeNumber = XmlFn.ReadSettingFromXml(attributeX, "number", 0)
        AttributeLevel = XmlFn.ReadSettingFromXml(attributeX, "level", 0)

        Return True
    End Function

    Public Overrides Function ToString() As String
        ' Level is appended only when above zero, e.g. ", level=2".
        Return String.Format("StationId={0}, type={1}, index={2}, number={3}", StationId, AttributeType, AttributeIndex, AttributeNumber) + _
                If(AttributeLevel > 0, String.Format(", level={0}", AttributeLevel), "")
    End Function

    'simple implementation of IEquatable
    Public Overloads Function Equals(other As ItemAttribute) As Boolean Implements IEquatable(Of ItemAttribute).Equals
        ' Equality uses StationId, AttributeType and AttributeNumber only, so two attributes
        ' differing just in index or level are equal. other must not be Nothing.
        With DirectCast(other, ItemAttribute)
            Return (_StationId = .StationId) AndAlso
                    (_AttributeType = .AttributeType) AndAlso
                    (_AttributeNumber = .AttributeNumber)
        End With
    End Function

    ''' <summary>
    ''' Hashes the same three fields as Equals, so equal instances hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return _StationId.GetHashCode Xor _AttributeType.GetHashCode Xor _AttributeNumber.GetHashCode
    End Function

End Class

''' <summary>
''' holds information related to the 'station' db table
''' holds the information a Client needs to remember to identify a station
''' </summary>
<DataContract>
Public Class StationAttribute
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' The setters below raise PropertyChanged only when the value differs, except for the
    ''' cases noted at BackColor, Description and Aliases.
    ''' </summary>
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    'station level attributes, like above, capture information that relates to how a client station behaves
    'these typically hold the database information needed to relate to an additional client parameter table

    ''' <summary>
    ''' StationId for the client representing the terminal area
    ''' </summary>
    ''' <returns></returns>
    Private _StationId As Integer
    <DataMember(EmitDefaultValue:=False)> _
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If _StationId.Equals(value) = False Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' represents the type of data being fed to a client
    ''' </summary>
    ''' <returns></returns>
    Private _ItemType As MediaItemTypes
    <DataMember(EmitDefaultValue:=False)>
    Public Property ItemType As MediaItemTypes
        Get
            Return _ItemType
        End Get
        Set(value As MediaItemTypes)
            If _ItemType.Equals(value) = False Then
                _ItemType = value
                NotifyPropertyChanged("ItemType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' represents the attribute type such as category or section
    ''' </summary>
    ''' <returns></returns>
    Private _AttributeType As AttributeTypeInfo.AttributesTypeEnum
    <DataMember(EmitDefaultValue:=False)>
    Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        Get
            Return _AttributeType
        End Get
        Set(value As AttributeTypeInfo.AttributesTypeEnum)
            If _AttributeType.Equals(value) = False Then
                _AttributeType = value
                NotifyPropertyChanged("AttributeType")
                ' PluralTypeDescription is derived from AttributeType, so bound views are told
                ' it changed too.
                NotifyPropertyChanged("PluralTypeDescription")
            End If
        End Set
    End Property

    Public ReadOnly Property PluralTypeDescription As String
        Get
            ' Category is the one irregular plural. Any other member gets "s" on its name, so
            ' a member named Section gives "Sections".
            Return If(_AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category,
                       "Categories",
                       _AttributeType.ToString & "s"
                    )
        End Get
    End Property

    ''' <summary>
    ''' represents the ID for the actual Category or Section etc
    ''' </summary>
    ''' <returns></returns>
    Private _AttributeNumber As Integer
    <DataMember(EmitDefaultValue:=False)>
    Public Property AttributeNumber As Integer
        Get
            Return _AttributeNumber
        End Get
        Set(value As Integer)
            If _AttributeNumber.Equals(value) = False Then
                _AttributeNumber = value
                NotifyPropertyChanged("AttributeNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' holds an optional backcolor
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _BackColor As Color?
    <DataMember(EmitDefaultValue:=False)>
    Public Property BackColor As Color?
        Get
            Return _BackColor
        End Get
        Set(value As Color?)
            ' While no color is stored, any assignment raises PropertyChanged, including
            ' setting Nothing again.
            If _BackColor.HasValue = False OrElse _BackColor.Equals(value) = False Then
                _BackColor = value
                NotifyPropertyChanged("BackColor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' holds the optional Description which is the display name
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _Description As String
    <DataMember(EmitDefaultValue:=False)>
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            ' While Description is Nothing, every assignment raises PropertyChanged. Changing
            ' a value to Nothing counts as a change.
            If _Description Is Nothing OrElse _Description.Equals(value) = False Then
                _Description = value
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property


    ''' <summary>
    ''' provides a collection of aliases which may be used with this attribute as part of a global search function
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _Aliases As ObjectModel.ObservableCollection(Of String)
    <DataMember(EmitDefaultValue:=False)>
    Public Property Aliases As ObjectModel.ObservableCollection(Of String)
        Get
            ' Never returns Nothing. Data contract deserialization skips constructors and may
            ' find no Aliases member, so the collection is created on first read.
            If (_Aliases Is Nothing) Then _Aliases = New ObjectModel.ObservableCollection(Of String)
            Return _Aliases
        End Get
        Set(value As ObjectModel.ObservableCollection(Of String))
            ' Compares by reference. A new collection with the same contents still raises; the
            ' same instance does not. Assigning Nothing makes the next read create an empty
            ' collection.
            If _Aliases Is Nothing OrElse
                _Aliases.Equals(value) = False Then
                _Aliases = value
                NotifyPropertyChanged("Aliases")
                NotifyPropertyChanged("AliasesAsString")
                NotifyPropertyChanged("AliasesToString")
            End If
        End Set
    End Property
    Public Property AliasesAsString As String
        Get
            ' Pipe-joined form for editing, e.g. {"pop","rock"} gives "pop|rock". An alias
            ' containing "|" does not round-trip.
            Return String.Join("|", Aliases.ToArray)
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                Aliases.Clear()
                NotifyPropertyChanged("Aliases")
                NotifyPropertyChanged("AliasesAsString")
                NotifyPropertyChanged("AliasesToString")
            Else
                ' Empty pieces are kept and nothing is trimmed, so "a||b " yields "a", "" and
                ' "b ".
                Dim newAliases() As String = value.Split({"|"c})
                ' The collection is refilled in place, so anyone holding it also sees
                ' CollectionChanged.
                Aliases.Clear()
                Aliases.AddRange(newAliases)
                NotifyPropertyChanged("Aliases")
                NotifyPropertyChanged("AliasesAsString")
                NotifyPropertyChanged("AliasesToString")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Comma-joined display text. It is never parsed back.
    ''' </summary>
    Public ReadOnly Property AliasesToString As String
        Get
            Return String.Join(",", Aliases.ToArray)
        End Get
    End Property


    Public Sub New()
    End Sub

    ''' <summary>
    ''' The constructors write fields directly, so no PropertyChanged is raised during
    ''' construction.
    ''' </summary>
    Public Sub New(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer, description As String)
        _StationId = stationId
        _ItemType = itemType
        _AttributeType = attributeType
        _AttributeNumber = attributeNumber
        _Description = description
    End Sub

    Public Sub New(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer, description As String, aliases() As String)
        _StationId = stationId
        _ItemType = itemType
        _AttributeType = attributeType
        _AttributeNumber = attributeNumber
        _Description = description
        ' aliases must not be Nothing, since the ObservableCollection constructor rejects a
        ' null sequence.
        _Aliases = New ObjectModel.ObservableCollection(Of String)(aliases)
    End Sub

    ''' <summary>
    ''' Aliases are not written here. Only the data contract carries them.
    ''' </summary>
    Public ReadOnly Property Xml As XElement
        Get
            Dim attributeX As New XElement("stationAttribute")
            attributeX.Add(New XAttribute("stationId", _StationId))
            attributeX.Add(New XAttribute("itemType", _ItemType.ToString))
            attributeX.Add(New XAttribute("type", _AttributeType.ToString))
            attributeX.Add(New XAttribute("number", _AttributeNumber.ToString))
            attributeX.Add(XmlFn.ToXElement(_Description, "description"))
            Dim bc = _BackColor
            ' XElement.Add ignores Nothing, so backColor appears only when set. Color.ToString
            ' gives text such as "#FFFF0000" for red, which SetXml parses back with
            ' ColorConverter.
            attributeX.Add(If(bc.HasValue, XmlFn.ToXElement(bc.Value.ToString, "backColor"), Nothing))
            Return attributeX
        End Get
    End Property

    Public Function SetXml(attributeX As XElement) As Boolean
        If (attributeX Is Nothing) Then Return False
        Try
            StationId = CInt(Val(attributeX.@stationId))
        Catch
        End Try
        Try
            Dim result As MediaItemTypes
            If [Enum].TryParse(attributeX.@itemType, result) Then ItemType = result
        Catch
        End Try
        Try
            Dim result As AttributeTypeInfo.AttributesTypeEnum
            If [Enum].TryParse(attributeX.@type, result) Then AttributeType = result
        Catch
        End Try
        Try
            AttributeNumber = CInt(Val(attributeX.@number))
        Catch
        End Try

        Description = XmlFn.ReadSettingFromXml(attributeX, "description", "") 'optional string

        Dim tmp = (From x In attributeX.Elements("backColor")).FirstOrDefault
        If (tmp Is Nothing) Then
            ' A missing backColor element clears the color. An unparseable one keeps the
            ' previous color.
            BackColor = Nothing
        Else
            Try
                BackColor = CType(ColorConverter.ConvertFromString(tmp.Value), Color)
            Catch ex As Exception
            End Try
        End If

        Return True
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("Station {0} {1} {2} {3} '{4}'", _StationId, _ItemType, _AttributeType, _AttributeNumber, _Description)
    End Function

End Class
