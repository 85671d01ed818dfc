Imports System.ComponentModel
Imports System.Globalization
Imports System.Xml.Serialization
Imports GaldeLio.Common5

''' <summary>
''' Base for each preference group. It raises PropertyChanged and stores free-form named settings
''' beside the typed properties.
''' </summary>
Public MustInherit Class PreferencesBase
  Implements INotifyPropertyChanged

  ' <summary>Called by WCF to create the Preferences object</summary>
  Protected Sub New()
  End Sub

  ' <summary>Gets all preferences metrics to the specified objeect bag </summary>
  Public MustOverride Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  Private _BaseDirectory As String = ""
  Public Property BaseDirectory As String
    Get
      Return _BaseDirectory
    End Get
    Set(value As String)
      If _BaseDirectory Is Nothing OrElse Not _BaseDirectory.Equals(value) Then
        _BaseDirectory = value
        NotifyPropertyChanged(NameOf(BaseDirectory))
      End If
    End Set
  End Property
  ''' <summary>
  ''' Returns Nothing when there are no custom entries, so no element is written. Shape:
  ''' &lt;preference&gt;&lt;preference
  ''' name="x"&gt;&lt;value&gt;v&lt;/value&gt;&lt;/preference&gt;…&lt;/preference&gt;.
  ''' </summary>
  <XmlElement(ElementName:="CustomPreferences")>
  Public Property CustomPreferencesXml As XElement
    Get
      If _CustomPreferences Is Nothing OrElse _CustomPreferences.Count = 0 Then Return Nothing
      Return <preference>
                 <%= From kvp In _CustomPreferences
                     Select <preference name=<%= kvp.Key %>>
                              <value><%= kvp.Value %></value>
                            </preference>
                 %>
               </preference>
    End Get
    Set(value As XElement)
      If value Is Nothing Then
        _CustomPreferences.Clear()
        Return
      End If
      ' Entries read here are merged. Names not present in the XML keep their current values,
      ' and only Nothing clears the whole set.
      Dim preferences As XElement() = (From p In value.Descendants("preference") Select p).ToArray
      If preferences.Count > 0 Then
        For Each preference As XElement In preferences
          Try
            ' An entry without a name attribute or value element throws and is skipped. The
            ' wrapper element, if it is among the descendants, is skipped the same way.
            CustomPreference(preference.Attribute("name").Value, "") = preference.Element("value").Value
          Catch ex As Exception
          End Try
        Next
      End If
    End Set
  End Property

  ''' <summary>
  ''' Holds only values that differed from the default given when they were set. A later read with
  ''' another default returns that new default.
  ''' </summary>
  Private ReadOnly _CustomPreferences As New Dictionary(Of String, String)
  ' <summary>Manages custom preferences flexibly</summary>
  ' <remarks>Use this rather than adding new properties for things that are used in fewer places.<para/>
  ' Purpose: so any begining developer can extend and modify the application without crafting the GUI or other components.<para/>
  ' This thing will only get used for rarely used tweaks & options.</remarks>
  Default Public Property CustomPreference(preferenceName As String, defaultValue As Single) As Single
    Get
      ' Val reads only invariant digits up to the first invalid character. "1.5x" gives 1.5, and
      ' non-numeric text gives 0, not the default.
      Return CSng(Val(CustomPreference(preferenceName, defaultValue.ToString(CultureInfo.InvariantCulture))))
    End Get
    Set(value As Single)
      CustomPreference(preferenceName, defaultValue.ToString(CultureInfo.InvariantCulture)) = value.ToString(CultureInfo.InvariantCulture)
    End Set
  End Property
  Default Public Property CustomPreference(preferenceName As String, defaultValue As Double) As Double
    Get
      Return Val(CustomPreference(preferenceName, defaultValue.ToString(CultureInfo.InvariantCulture)))
    End Get
    Set(value As Double)
      CustomPreference(preferenceName, defaultValue.ToString(CultureInfo.InvariantCulture)) = value.ToString(CultureInfo.InvariantCulture)
    End Set
  End Property
  Default Public Property CustomPreference(preferenceName As String, defaultValue As TimeSpan) As TimeSpan
    Get
      Dim result As TimeSpan
      ' Values are stored in the "c" format, for example "00:01:30". Unparsable text falls back
      ' to the default.
      If TimeSpan.TryParse(CustomPreference(preferenceName, defaultValue.ToString("c")), result) Then
        Return result
      Else
        Return defaultValue
      End If
    End Get
    Set(value As TimeSpan)
      CustomPreference(preferenceName, defaultValue.ToString("c")) = value.ToString("c")
    End Set
  End Property
  Default Public Property CustomPreference(preferenceName As String, defaultValue As Integer) As Integer
    Get
      ' CInt rounds half to even, so "2.5" gives 2. A stored number outside the Integer range
      ' throws OverflowException.
      Return CInt(Val(CustomPreference(preferenceName, defaultValue.ToString)))
    End Get
    Set(value As Integer)
      CustomPreference(preferenceName, defaultValue.ToString) = value.ToString
    End Set
  End Property
  ' <summary>Manages custom preferences flexibly</summary>
  ' <remarks>Use this rather than adding new properties for things that are used in fewer places.<para/>
  ' Purpose: so any begining developer can extend and modify the application without crafting the GUI or other components.<para/>
  ' This thing will only get used for rarely used tweaks & options.</remarks>
  Default Public Property CustomPreference(preferenceName As String, defaultValue As Boolean) As Boolean
    Get
      ' Stored as "1" or "0". CBool also accepts "True" and "False", but other non-numeric text
      ' throws InvalidCastException.
      Return CBool(CustomPreference(preferenceName, ModGeneral.ToInvariantString(If(defaultValue, 1, 0))))
    End Get
    Set(value As Boolean)
      CustomPreference(preferenceName, ModGeneral.ToInvariantString(If(defaultValue, 1, 0))) = ModGeneral.ToInvariantString(If(value, 1, 0))
    End Set
  End Property
  ' <summary>Manages custom preferences flexibly</summary>
  ' <remarks>Use this rather than adding new properties for things that are used in fewer places.<para/>
  ' Purpose: so any begining developer can extend and modify the application without crafting the GUI or other components.<para/>
  ' This thing will only get used for rarely used tweaks & options.</remarks>
  ' <summary>A custom preference's text, or "" when none is kept.</summary>
  Default Public Property CustomPreference(preferenceName As String) As String
    Get
      Return CustomPreference(preferenceName, "")
    End Get
    Set(value As String)
      CustomPreference(preferenceName, "") = value
    End Set
  End Property
  Default Public Property CustomPreference(preferenceName As String, defaultValue As String) As String
    Get
      ' A Nothing name makes ContainsKey throw, which returns the default. The setter has no
      ' such guard.
      Try
        If _CustomPreferences.ContainsKey(preferenceName) Then
          Return _CustomPreferences(preferenceName)
        Else
          Return defaultValue
        End If
      Catch ex As Exception
        Return defaultValue
      End Try
    End Get
    Set(value As String)
      If _CustomPreferences.ContainsKey(preferenceName) Then
        ' VB string "=" treats Nothing and "" as equal. Setting the default removes the entry
        ' rather than storing it.
        If value = defaultValue Then
          _CustomPreferences.Remove(preferenceName)
        Else
          _CustomPreferences(preferenceName) = value
        End If
      Else
        ' A value equal to the default is never added, which keeps the dictionary and the XML
        ' minimal.
        If value <> defaultValue Then
          _CustomPreferences.Add(preferenceName, value)
        End If
      End If
    End Set
  End Property

End Class
