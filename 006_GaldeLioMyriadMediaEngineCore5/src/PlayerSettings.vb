' Holds per-player display settings, per-item-type player ranges, and the audio device numbers
' used for editing and recording. PlayerSettings and PlayerOrderSettings raise PropertyChanged
' when their values change, and each can also be read from or written to XML through its Friend
' Xml property. PlayerOrdersSettings keeps one PlayerOrderSettings per item type.
' CheckMediaTypesValid fills in any missing item types, and GetByItemType looks an entry up. Call
' CheckMediaTypesValid before relying on GetByItemType, because a lookup returns Nothing for an
' item type that has no entry yet.
Imports System.Windows.Media
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5.Multimedia5Shared

<Runtime.Serialization.DataContract()>
Public Class PlayerSettings
  Implements INotifyPropertyChanged

  <Runtime.Serialization.IgnoreDataMember()>
  Friend Property Xml() As XElement
    Get
      ' Builds a <player> element with five children. Colors are written with Color.ToString,
      ' which gives the #AARRGGBB hex form, so ColorConverter can read them back in the setter.
      Dim xElem As New XElement(XName.Get("player"))
      xElem.Add(New XElement(XName.Get("deviceId"), DeviceId))
      xElem.Add(New XElement(XName.Get("caption"), Caption))

      xElem.Add(New XElement(XName.Get("color"), Color.ToString()))
      xElem.Add(New XElement(XName.Get("textColor"), TextColor.ToString()))
      xElem.Add(New XElement(XName.Get("isAlwaysVisible"), IsAlwaysVisible))

      Return xElem
    End Get
    Set(value As XElement)
      ' Descendants finds the element at any depth and FirstOrDefault takes the first match. If an
      ' element is missing or rejected, the current value stays as it was.
      Dim deviceIdElem As XElement = value.Descendants(XName.Get("deviceId")).Select(Function(d) d).FirstOrDefault
      ' Val reads the leading number of the text, so "3abc" gives 3. Zero, negative or non-numeric
      ' text leaves DeviceId unchanged.
      If deviceIdElem IsNot Nothing AndAlso Val(deviceIdElem.Value) > 0 Then
        DeviceId = CInt(Val(deviceIdElem.Value))
      End If
      Dim captionElem As XElement = value.Descendants(XName.Get("caption")).Select(Function(d) d).FirstOrDefault
      ' Blank or whitespace-only captions are ignored so that a saved empty caption does not
      ' overwrite the current one.
      If captionElem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(CStr(captionElem)) Then
        Caption = captionElem.Value
      End If
      Dim colElem As XElement = value.Descendants(XName.Get("color")).Select(Function(d) d).FirstOrDefault
      ' ConvertFromString throws on text it cannot read as a color. The exception is swallowed, so
      ' a bad value keeps the previous color.
      Try
        If colElem IsNot Nothing AndAlso ColorConverter.ConvertFromString(CStr(colElem)) IsNot Nothing Then
          Color = CType(ColorConverter.ConvertFromString(colElem.Value), Color)
        End If
      Catch ex As Exception
      End Try
      Dim txtElem As XElement = value.Descendants(XName.Get("textColor")).Select(Function(d) d).FirstOrDefault
      Try
        If txtElem IsNot Nothing AndAlso ColorConverter.ConvertFromString(CStr(txtElem)) IsNot Nothing Then
          TextColor = CType(ColorConverter.ConvertFromString(txtElem.Value), Color)
        End If
      Catch ex As Exception
      End Try

      Dim alwaysVis As XElement = value.Descendants(XName.Get("isAlwaysVisible")).Select(Function(d) d).FirstOrDefault
      Dim isVisible As Boolean
      ' TryParse accepts "True" or "False" in any letter case. Any other text leaves
      ' IsAlwaysVisible as it was.
      If alwaysVis IsNot Nothing AndAlso Boolean.TryParse(alwaysVis.Value, isVisible) Then
        IsAlwaysVisible = isVisible
      End If
    End Set
  End Property

  ''' <summary>
  ''' Type is an auto-property, so changing it raises no PropertyChanged.
  ''' </summary>
  <Runtime.Serialization.DataMember()>
  <ComponentModel.DefaultValue(0)>
  Public Property Type As MediaDeviceTypeEnum
  <Runtime.Serialization.DataMember()>
  Public Property DeviceId As Integer
    Get
      Return _DeviceId
    End Get
    Set(value As Integer)
      ' PropertyChanged is raised only when the value really changes, which avoids needless
      ' notifications to bound listeners.
      If Not _DeviceId.Equals(value) Then
        _DeviceId = value
        NotifyPropertyChanged("DeviceId")
      End If
    End Set
  End Property
  Private _DeviceId As Integer
  <Runtime.Serialization.DataMember()>
  Public Property Caption As String
    Get
      Return _Caption
    End Get
    Set(value As String)
      ' While _Caption is Nothing, any assignment notifies, even one that assigns Nothing.
      If _Caption Is Nothing OrElse Not _Caption.Equals(value) Then
        _Caption = value
        NotifyPropertyChanged("Caption")
      End If
    End Set
  End Property
  Private _Caption As String = ""
  <Runtime.Serialization.DataMember()>
  Public Property Color As Color
    Get
      Return _Color
    End Get
    Set(value As Color)
      If Not _Color.Equals(value) Then
        _Color = value
        NotifyPropertyChanged("Color")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Left at the structure's default by the parameterless constructor. The full constructor sets
  ''' DarkGray instead.
  ''' </summary>
  Private _Color As Color
  <Runtime.Serialization.DataMember()>
  Public Property TextColor As Color
    Get
      Return _TextColor
    End Get
    Set(value As Color)
      If Not _TextColor.Equals(value) Then
        _TextColor = value
        NotifyPropertyChanged("TextColor")
      End If
    End Set
  End Property
  Private _TextColor As Color = Colors.Black
  ''' <summary>
  ''' With EmitDefaultValue False, a False value is left out of the serialized output.
  ''' </summary>
  <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
  Public Property IsAlwaysVisible As Boolean
  ''' <summary>
  ''' Unlike the other constructor, this one leaves IsAlwaysVisible False and Color at its default
  ''' value.
  ''' </summary>
  Public Sub New()
  End Sub
  Public Sub New(playerType As MediaDeviceTypeEnum,
                 deviceId As Integer,
                 caption As String
                )
    Type = playerType
    Me.DeviceId = deviceId
    Me.Caption = caption
    IsAlwaysVisible = True
    Color = Colors.DarkGray
  End Sub
  ''' <summary>
  ''' Only DeviceId raises a notification, and only when it changes. Type changes without one.
  ''' </summary>
  Public Sub SetDevice(playerType As MediaDeviceTypeEnum, deviceId As Integer)
    Type = playerType
    Me.DeviceId = deviceId
  End Sub

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub
End Class

<Runtime.Serialization.DataContract()>
Public Class PlayerOrderSettings
  Implements INotifyPropertyChanged
  ''' <summary>
  ''' Both constructors set HasLastPlayer True, so LastPlayer starts as an independent value of 255.
  ''' </summary>
  Private Sub New()
    HasLastPlayer = True
  End Sub
  Public Sub New(itemType As ItemTypesEnum)
    HasLastPlayer = True
    Me.ItemType = itemType
  End Sub
  <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
  <System.Xml.Serialization.XmlAttribute()>
  Public Property ItemType As ItemTypesEnum
    Get
      Return _ItemType

    End Get
    Set(value As ItemTypesEnum)
      ' ItemTypeName is derived from _ItemType, so both names are raised together.
      If Not _ItemType.Equals(value) Then
        _ItemType = value
        NotifyPropertyChanged("ItemType")
        NotifyPropertyChanged("ItemTypeName")
      End If
    End Set
  End Property
  Private _ItemType As ItemTypesEnum = ItemTypesEnum.Empty

  Public ReadOnly Property ItemTypeName As String
    Get
      Select Case _ItemType
        Case ItemTypesEnum.MediaWallItem
          Return "Mediawall Item"
        Case ItemTypesEnum.FavouriteItem
          Return "Favourite Item"
        Case ItemTypesEnum.PreviewItem
          Return "Preview Item"
        Case ItemTypesEnum.AutoHook
          Return "Auto-Hook/Play Item's Hook (Log)"
        Case Else
          ' Every value not handled above is cast to MyriadItemTypes, named by the shared helper,
          ' and given the suffix " (Log)".
          Return MediaEngCoreShared.GetItemTypeName(CType(_ItemType, MyriadItemTypes), ItemDescriptionTypeEnum.TypeName) & " (Log)"
      End Select
    End Get
  End Property
  <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
  <ComponentModel.DefaultValue(1)>
  Public Property FirstPlayer As Integer
    Get
      Return _FirstPlayer
    End Get
    Set(value As Integer)
      ' Zero acts as a reset to the full range. It becomes 1 and LastPlayer becomes 255. If
      ' FirstPlayer was already 1, only LastPlayer raises a notification.
      If value = 0 Then
        value = 1
        LastPlayer = 255
      End If
      If Not _FirstPlayer.Equals(value) Then
        _FirstPlayer = value
        NotifyPropertyChanged("FirstPlayer")
        ' Without its own last player, the range is a single player, so setting FirstPlayer to 3
        ' also stores 3 as LastPlayer.
        If Not HasLastPlayer Then
          LastPlayer = _FirstPlayer
        End If
      End If
    End Set
  End Property
  Private _FirstPlayer As Integer = 1
  <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
  <ComponentModel.DefaultValue(255)>
  Public Property LastPlayer As Integer
    Get
      ' When HasLastPlayer is False, the getter mirrors _FirstPlayer and ignores the stored value.
      ' The setter has no equality check, so every assignment notifies.
      If Not HasLastPlayer Then
        Return _FirstPlayer
      Else
        Return CInt(_LastPlayer)
      End If
    End Get
    Set(value As Integer)
      _LastPlayer = value
      NotifyPropertyChanged("LastPlayer")
    End Set
  End Property
  Private _LastPlayer As Integer = 255
  <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
  <ComponentModel.DefaultValue(True)>
  Public Property HasLastPlayer As Boolean
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub
  ''' <summary>
  ''' Negative values mark item kinds outside the log. Other values are cast to MyriadItemTypes by
  ''' the code that uses them.
  ''' </summary>
  Public Enum ItemTypesEnum
    MediaWallItem = -100
    FavouriteItem = -75
    PreviewItem = -1
    Empty = 0
    LogBasicMediaItem = 2
    Link = 3
    Advert = 4
    Song = 7
    VoiceLink = 9
    AutoHook = 21
    NewsAudio = 42
    ' The values only the playout's code (007) uses.
    Automatic = -50
    [Default] = -25
    Jingle = 6
  End Enum

  <Runtime.Serialization.IgnoreDataMember()>
  Friend Property Xml() As XElement
    Get
      ' Adding Nothing does nothing in LINQ to XML, so first and last players equal to their
      ' defaults (1 and 255) are simply left out. The raw _LastPlayer is written, not the mirrored
      ' property value.
      Dim xElemPlayerOrderSetting As New XElement(XName.Get("playerOrder"))
      xElemPlayerOrderSetting.Add(New XAttribute(XName.Get("itemType"), ItemType))
      xElemPlayerOrderSetting.Add(If(_FirstPlayer = 1, Nothing, New XElement(XName.Get("firstPlayer"), _FirstPlayer)))
      xElemPlayerOrderSetting.Add(If(_LastPlayer = 255, Nothing, New XElement(XName.Get("lastPlayer"), _LastPlayer)))
      Return xElemPlayerOrderSetting
    End Get
    Set(value As XElement)
      ' The itemType attribute is not read back. FirstPlayer is applied first because its setter
      ' may overwrite LastPlayer, and a lastPlayer element found afterwards then takes priority.
      Dim elem As XElement = value.Descendants(XName.Get("firstPlayer")).Select(Function(player) player).FirstOrDefault
      If elem IsNot Nothing AndAlso Val(elem.Value) > 0 Then
        FirstPlayer = CInt(Val(elem.Value))
      End If

      elem = value.Descendants(XName.Get("lastPlayer")).Select(Function(player) player).FirstOrDefault
      If elem IsNot Nothing AndAlso Val(elem.Value) > 0 Then
        LastPlayer = CInt(Val(elem.Value))
      End If
    End Set
  End Property
  Public Overrides Function ToString() As String
    ' Shows the stored _LastPlayer, even when HasLastPlayer is False and the LastPlayer property
    ' would report FirstPlayer instead.
    Return $"{ItemTypeName} - First:{_FirstPlayer} Last:{_LastPlayer}"
  End Function
End Class

<Runtime.Serialization.DataContract()>
Public Class PlayerOrdersSettings
  <Runtime.Serialization.DataMember()>
  Public Property MediaTypes As List(Of PlayerOrderSettings)
    Get
      Return _MediaTypes
    End Get
    Private Set(value As List(Of PlayerOrderSettings))
      _MediaTypes = value
    End Set
  End Property
  Private _MediaTypes As List(Of PlayerOrderSettings) = New List(Of PlayerOrderSettings)
  Private Sub TestForMediaType(itemType As PlayerOrderSettings.ItemTypesEnum)
    ' Adds a default entry only when the item type has none. Existing entries, including any
    ' duplicates already in the list, are kept as they are.
    If _MediaTypes.Where(Function(p) p.ItemType = itemType).Select(Function(p) p).FirstOrDefault Is Nothing Then
      _MediaTypes.Add(New PlayerOrderSettings(itemType))
    End If
  End Sub
  Friend Sub CheckMediaTypesValid()
    ' The three interface item kinds are always ensured. Log kinds are added only if the shared
    ' helper reports them as playable.
    TestForMediaType(PlayerOrderSettings.ItemTypesEnum.MediaWallItem)
    TestForMediaType(PlayerOrderSettings.ItemTypesEnum.FavouriteItem)
    TestForMediaType(PlayerOrderSettings.ItemTypesEnum.PreviewItem)
    For Each itemType As PlayerOrderSettings.ItemTypesEnum In [Enum].GetValues(GetType(PlayerOrderSettings.ItemTypesEnum))
      If MediaEngCoreShared.IsMyriadTypePlayable(CType(itemType, MyriadItemTypes), False) Then
        TestForMediaType(itemType)
      End If
    Next
    ' After the additions above this lookup cannot return Nothing. Turning off HasLastPlayer for
    ' previews makes their LastPlayer follow FirstPlayer, so a preview uses a single player.
    GetByItemType(PlayerOrderSettings.ItemTypesEnum.PreviewItem).HasLastPlayer = False
  End Sub
  Public Function GetByItemType(itemType As PlayerOrderSettings.ItemTypesEnum) As PlayerOrderSettings
    ' Returns the first entry for the item type, or Nothing if there is none.
    Return MediaTypes.Where(Function(p) p.ItemType = itemType).Select(Function(p) p).FirstOrDefault()
  End Function
End Class

<Runtime.Serialization.DataContract()>
Public Class MediaDevicesSettings
  ''' <summary>
  ''' These four device numbers have no change notification. A value of zero is left out of the
  ''' serialized output.
  ''' </summary>
  <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
  Public Property EditAudio As Short
    Get
      Return _EditAudio
    End Get
    Set(value As Short)
      _EditAudio = value
    End Set
  End Property
  Private _EditAudio As Short
  <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
  Public Property RecordAudio As Short
    Get
      Return _RecordAudio
    End Get
    Set(value As Short)
      _RecordAudio = value
    End Set
  End Property
  Private _RecordAudio As Short
  <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
  Public Property SegEditPlaybackAudio As Short
    Get
      Return _SegEditPlaybackAudio
    End Get
    Set(value As Short)
      _SegEditPlaybackAudio = value
    End Set
  End Property
  Private _SegEditPlaybackAudio As Short
  <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
  Public Property SegEditRecordAudio As Short
    Get
      Return _SegEditRecordAudio
    End Get
    Set(value As Short)
      _SegEditRecordAudio = value
    End Set
  End Property
  Private _SegEditRecordAudio As Short
End Class
