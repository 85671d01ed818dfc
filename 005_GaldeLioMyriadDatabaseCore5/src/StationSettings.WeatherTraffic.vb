' Holds the weather and traffic parts of the station settings as nested classes of plain
' properties, one class per data source. Most of these classes implement INotifyPropertyChanged.
' Their setters follow one pattern: compare the incoming value with the backing field, store it
' only when it differs, then raise PropertyChanged with the property's exact name so bound views
' refresh. TrafficSettings picks the active provider and owns one settings object per provider,
' each created eagerly with its parent. Some nested classes store values without raising any
' notification, and three traffic classes do not implement the interface at all.
Imports System.ComponentModel

Partial Public Class StationSettings
    Implements INotifyPropertyChanged

#Region "Data Contract"

    Partial Public Class WeatherSettings
        Implements INotifyPropertyChanged

#Region "Sub Classes"
#Region "UK Met Office"

        Partial Public Class UkMetOfficeSettingsClass
            Implements INotifyPropertyChanged

            ''' <summary>
            ''' Has no initializer, so the site ID starts at 0 until a value is assigned through the
            ''' setter below.
            ''' </summary>
            Private _MetOfficeWeatherSiteId As Integer
            ''' <summary>
            ''' Get or Set the ID number of a site used by the Met Office UK
            ''' </summary>
            ''' <returns></returns>
            Public Property MetOfficeWeatherSiteId As Integer
                Get
                    Return _MetOfficeWeatherSiteId
                End Get
                Set(value As Integer)
                    ' Integer.Equals compares by value, so assigning the current number again
                    ' stores nothing and raises nothing, which avoids redundant refreshes in
                    ' anything bound to this property.
                    If Not _MetOfficeWeatherSiteId.Equals(value) Then
                        _MetOfficeWeatherSiteId = value
                        ' The name passed must match the property name exactly, because listeners
                        ' that filter on PropertyName ignore any other text.
                        NotifyPropertyChanged("MetOfficeWeatherSiteId")
                    End If
                End Set
            End Property
        End Class

#End Region

#Region "Isle of Man Weather Settings"

        ''' <summary>
        ''' Holds four independent Boolean switches, all starting True. Each one raises
        ''' PropertyChanged only on a real change, and no switch depends on another.
        ''' </summary>
        Public Class IoMGovWeatherSettingsClass
            Implements System.ComponentModel.INotifyPropertyChanged

#Region "INotifyPropertyChanged"

            ''' <summary>
            ''' The event is declared on this nested class itself, so a subscriber must attach to
            ''' this object to hear changes to its own properties.
            ''' </summary>
            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            ''' <summary>
            ''' Protected Friend lets derived classes and any code in the same assembly raise the
            ''' event for this object. RaiseEvent does nothing when there are no handlers, so
            ''' setters can call this before anything has subscribed.
            ''' </summary>
            Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
            End Sub

#End Region

            ''' <summary>
            ''' Starts True, so a newly created object has this forecast enabled until it is
            ''' explicitly set to False.
            ''' </summary>
            Private _UseCurrentForecast As Boolean = True
            ''' <summary>
            ''' Use Forecasts for Three Hourly Period Today
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property UseCurrentForecast As Boolean
                Get
                    Return _UseCurrentForecast
                End Get
                Set(value As Boolean)
                    ' Only a True-to-False or False-to-True change stores and notifies. For
                    ' example, setting True on a new instance leaves the field alone and raises
                    ' nothing.
                    If Not _UseCurrentForecast.Equals(value) Then
                        _UseCurrentForecast = value
                        NotifyPropertyChanged("UseCurrentForecast")
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Also starts True and uses the same change-only notification as UseCurrentForecast.
            ''' </summary>
            Private _UseCurrentShippingForecast As Boolean = True
            ''' <summary>
            ''' Use Shipping Forecasts for Three Hourly Period Today
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property UseCurrentShippingForecast As Boolean
                Get
                    Return _UseCurrentShippingForecast
                End Get
                Set(value As Boolean)
                    If Not _UseCurrentShippingForecast.Equals(value) Then
                        _UseCurrentShippingForecast = value
                        NotifyPropertyChanged("UseCurrentShippingForecast")
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Starts True, so five-day forecasts are enabled by default, and the property notifies
            ''' only on an actual change.
            ''' </summary>
            Private _Use5DayForecast As Boolean = True
            ''' <summary>
            ''' Use Forecasts for Three Hourly Period Days Other than Today (??)
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Use5DayForecast As Boolean
                Get
                    Return _Use5DayForecast
                End Get
                Set(value As Boolean)
                    If Not _Use5DayForecast.Equals(value) Then
                        _Use5DayForecast = value
                        NotifyPropertyChanged("Use5DayForecast")
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Starts True, like the other three switches in this class.
            ''' </summary>
            Private _Use5DayShippingForecast As Boolean = True
            ''' <summary>
            ''' Use Shipping Forecasts for Three Hourly Period Days Other than Today (??)
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Use5DayShippingForecast As Boolean
                Get
                    Return _Use5DayShippingForecast
                End Get
                Set(value As Boolean)
                    If Not _Use5DayShippingForecast.Equals(value) Then
                        _Use5DayShippingForecast = value
                        NotifyPropertyChanged("Use5DayShippingForecast")
                    End If
                End Set
            End Property

        End Class

#End Region

#Region "Open Weather Map"

        ''' <summary>
        ''' Groups the key, forecast period and measurement units for this source. All three setters
        ''' store and notify only when the value actually changes.
        ''' </summary>
        Public Class OpenWeatherMapSettingsClass
            Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
            End Sub

#End Region

            ''' <summary>
            ''' Starts as Nothing rather than an empty string, so code that reads it before a key
            ''' has been assigned gets Nothing.
            ''' </summary>
            Private _APIKey As String
            ''' <summary>
            ''' Get or Set the API Key provided by OpenWeatherMap
            ''' </summary>
            ''' <returns></returns>
            Public Property APIKey As String
                Get
                    Return _APIKey
                End Get
                Set(value As String)
                    ' Testing Is Nothing first, with OrElse short-circuiting, means Equals is
                    ' never called on a null field, which would throw. String.Equals is ordinal
                    ' and case-sensitive, so changing "abc" to "ABC" stores and notifies. While
                    ' the field is still Nothing, every assignment stores and notifies, including
                    ' an assignment of Nothing.
                    If _APIKey Is Nothing OrElse Not _APIKey.Equals(value) Then
                        _APIKey = value
                        NotifyPropertyChanged("APIKey")
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Has no initializer, so Period starts at whichever enum member has the underlying
            ''' value 0.
            ''' </summary>
            Private _Period As OpenWeatherMapPeriodEnum
            ''' <summary>
            ''' Get or Set the period for displaying weather forecasts from OpenWeatherMap
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Period As OpenWeatherMapPeriodEnum
                Get
                    Return _Period
                End Get
                Set(value As OpenWeatherMapPeriodEnum)
                    ' Enum Equals compares underlying values, so setting the member that is
                    ' already stored raises nothing.
                    If Not _Period.Equals(value) Then
                        _Period = value
                        NotifyPropertyChanged("Period")
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Like Period, Units starts at the enum member whose value is 0 until it is set.
            ''' </summary>
            Private _Units As OpenWeatherMapUnitsEnum
            ''' <summary>
            ''' Get or Set the units for displaying weather measurements from OpenWeatherMap 
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Units As OpenWeatherMapUnitsEnum
                Get
                    Return _Units
                End Get
                Set(value As OpenWeatherMapUnitsEnum)
                    If Not _Units.Equals(value) Then
                        _Units = value
                        NotifyPropertyChanged("Units")
                    End If
                End Set
            End Property
        End Class

#End Region

#Region "Australian BOM"

        ''' <summary>
        ''' Holds a single location choice. It starts at the enum's zero member and notifies only
        ''' when a different member is assigned.
        ''' </summary>
        Public Class AusBOMSettingsClass
            Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
            End Sub

#End Region

            Private _Location As AusBOMLocationEnum
            Public Property Location As AusBOMLocationEnum
                Get
                    Return _Location
                End Get
                Set(value As AusBOMLocationEnum)
                    If Not _Location.Equals(value) Then
                        _Location = value
                        NotifyPropertyChanged("Location")
                    End If
                End Set
            End Property
        End Class

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Selects which traffic provider is active and keeps a separate settings object for every
    ''' provider. Changing Provider never resets those objects, so values entered for one provider
    ''' survive a switch to another and back.
    ''' </summary>
    Public Class TrafficSettings
        Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#End Region

        ''' <summary>
        ''' Starts at HighwaysEngland, so HasTrafficProvider is True on a freshly created instance.
        ''' </summary>
        Private _Provider As TrafficProviderEnum = TrafficProviderEnum.HighwaysEngland
        ''' <summary>
        ''' Get or Set the Traffic Provider
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Provider As TrafficProviderEnum
            Get
                Return _Provider
            End Get
            Set(value As TrafficProviderEnum)
                If Not _Provider.Equals(value) Then
                    _Provider = value
                    NotifyPropertyChanged("Provider")
                    ' HasTrafficProvider has no setter and is computed from _Provider, so its
                    ' change is announced here. For example, going from HighwaysEngland to None
                    ' raises both names and HasTrafficProvider turns False. Switching between two
                    ' non-None providers also raises it, even though it stays True.
                    NotifyPropertyChanged("HasTrafficProvider")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Returns True if a provider has been chosen
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property HasTrafficProvider() As Boolean
            Get
                ' Only TrafficProviderEnum.None counts as having no provider; every other member
                ' returns True.
                Return (_Provider <> TrafficProviderEnum.None)
            End Get
        End Property

#Region "Settings"

        ''' <summary>
        ''' Created together with the parent, so the getter returns a usable object without a null
        ''' check unless a caller assigns Nothing through the setter.
        ''' </summary>
        Private _InrixUkSettings As New InrixSettingsClass
        Public Property InrixUkSettings As InrixSettingsClass
            Get
                Return _InrixUkSettings
            End Get
            Set(value As InrixSettingsClass)
                ' Replaces the whole object without comparing or notifying. Handlers attached to
                ' the old instance's PropertyChanged stay on that old instance and hear nothing
                ' from the replacement.
                _InrixUkSettings = value
            End Set
        End Property


        Private _HighwaysEnglandSettings As New HighwaysEnglandSettingsClass
        Public Property HighwaysEnglandSettings As HighwaysEnglandSettingsClass
            Get
                Return _HighwaysEnglandSettings
            End Get
            Set(value As HighwaysEnglandSettingsClass)
                ' Replacing the object here is likewise unannounced; listeners on the previous
                ' instance are not moved to the new one.
                _HighwaysEnglandSettings = value
            End Set
        End Property

        ''' <summary>
        ''' Created eagerly, like the other provider settings, and swapped without notification by
        ''' its setter.
        ''' </summary>
        Private _TrafficScotlandSettings As New TrafficScotlandSettingsClass
        Public Property TrafficScotlandSettings As TrafficScotlandSettingsClass
            Get
                Return _TrafficScotlandSettings
            End Get
            Set(value As TrafficScotlandSettingsClass)
                _TrafficScotlandSettings = value
            End Set
        End Property

        Private _TrafficWalesSettings As New TrafficWalesSettingsClass
        Public Property TrafficWalesSettings As TrafficWalesSettingsClass
            Get
                Return _TrafficWalesSettings
            End Get
            Set(value As TrafficWalesSettingsClass)
                _TrafficWalesSettings = value
            End Set
        End Property

        ''' <summary>
        ''' Starts with the default address list defined in TrafficGenericSettingsClass, so a new
        ''' TrafficSettings already carries those entries.
        ''' </summary>
        Private _TrafficGenericSettings As New TrafficGenericSettingsClass
        Public Property TrafficGenericSettings As TrafficGenericSettingsClass
            Get
                Return _TrafficGenericSettings
            End Get
            Set(value As TrafficGenericSettingsClass)
                _TrafficGenericSettings = value
            End Set
        End Property

        ''' <summary>
        ''' Created eagerly, so the key, language and radius are readable before anything is
        ''' configured.
        ''' </summary>
        Private _HereTrafficSettings As New HERETrafficSettingsClass
        Public Property HereTrafficSettings As HERETrafficSettingsClass
            Get
                Return _HereTrafficSettings
            End Get
            Set(value As HERETrafficSettingsClass)
                _HereTrafficSettings = value
            End Set
        End Property

#End Region

#Region "Provider Specific Settings"
#Region "Inrix UK Traffic JamsPro API"

        ''' <summary>
        ''' Implements the interface, but the AccountName setter below assigns directly and never
        ''' raises PropertyChanged.
        ''' </summary>
        Public Class InrixSettingsClass
            Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
            End Sub

#End Region

            ''' <summary>
            ''' Starts as an empty string rather than Nothing, so string calls on a fresh instance
            ''' do not meet a null reference.
            ''' </summary>
            Private _AccountName As String = ""
            ''' <summary>
            ''' Get or Set the account name provided by Inrix
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property AccountName As String
                Get
                    Return _AccountName
                End Get
                Set(value As String)
                    ' Stores any value, including Nothing or the same text, without comparing and
                    ' without telling bound views.
                    _AccountName = value
                End Set
            End Property

        End Class

#End Region

#Region "Highways England"

        ''' <summary>
        ''' None of the three setters here raise PropertyChanged. Values are stored exactly as
        ''' given, with no comparison or range check.
        ''' </summary>
        Public Class HighwaysEnglandSettingsClass
            Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
            End Sub

#End Region

            ''' <summary>
            ''' Defaults to the All member, so no region filtering is selected until Region is
            ''' changed.
            ''' </summary>
            Private _Region As HighwaysEnglandRegionsEnum = HighwaysEnglandRegionsEnum.All
            ''' <summary>
            ''' Get or Set the Highways England Region for traffic events to be shown
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Region() As HighwaysEnglandRegionsEnum
                Get
                    Return _Region
                End Get
                Set(value As HighwaysEnglandRegionsEnum)
                    _Region = value
                End Set
            End Property

            ''' <summary>
            ''' Defaults to 50 km.
            ''' </summary>
            Private _IncidentRadiusKm As Integer = 50
            ''' <summary>
            ''' Get or Set the radius in Kilometres from an established reference point in the UK (e.g. Overton-On-Dee) in which any incidents will be included
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property IncidentRadiusKm() As Integer
                Get
                    Return _IncidentRadiusKm
                End Get
                Set(value As Integer)
                    ' Zero or negative numbers are stored unchanged, so any lower limit has to be
                    ' applied where the radius is used.
                    _IncidentRadiusKm = value
                End Set
            End Property

            ''' <summary>
            ''' Defaults to False, and the setter stores the value without notifying.
            ''' </summary>
            Private _IncludeTFLStatus As Boolean = False
            Public Property IncludeTFLStatus As Boolean
                Get
                    Return _IncludeTFLStatus
                End Get
                Set(value As Boolean)
                    _IncludeTFLStatus = value
                End Set
            End Property
        End Class

#End Region

#Region "Traffic Scotland"

        ''' <summary>
        ''' Plain holder that does not implement INotifyPropertyChanged, so later changes made in
        ''' code are not pushed to anything bound to it.
        ''' </summary>
        Public Class TrafficScotlandSettingsClass
            ''' <summary>
            ''' Defaults to 50 km and accepts any Integer, including zero or negative values.
            ''' </summary>
            Private _IncidentRadiusKm As Integer = 50
            ''' <summary>
            ''' Get or Set the radius in Kilometres from an established reference point in Scotland (e.g. Cumbernauld) in which any incidents will be included
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property IncidentRadiusKm() As Integer
                Get
                    Return _IncidentRadiusKm
                End Get
                Set(value As Integer)
                    _IncidentRadiusKm = value
                End Set
            End Property
        End Class

#End Region

#Region "Traffic Wales"

        ''' <summary>
        ''' Plain holder with no change notification, like TrafficScotlandSettingsClass.
        ''' </summary>
        Public Class TrafficWalesSettingsClass
            ''' <summary>
            ''' Defaults to False.
            ''' </summary>
            Private _UseWelshVersion As Boolean = False
            ''' <summary>
            ''' Get or Set the indicator to use the Welsh version of incident updates
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property UseWelshVersion() As Boolean
                Get
                    Return _UseWelshVersion
                End Get
                Set(value As Boolean)
                    _UseWelshVersion = value
                End Set
            End Property
        End Class

#End Region

#Region "Traffic Watch NI"

        ''' <summary>
        ''' Plain holder with no change notification that keeps its addresses in one string rather
        ''' than in a collection.
        ''' </summary>
        Public Class TrafficGenericSettingsClass
            ''' <summary>
            ''' The default packs three addresses into this single string, separated by semicolons.
            ''' </summary>
            Private _Urls As String = "http://rss.trafficwatchni.com/trafficwatchni_roadworks_rss.xml;http://rss.trafficwatchni.com/trafficwatchni_incidents_rss.xml;http://rss.trafficwatchni.com/trafficwatchni_events_rss.xml"
            Public Property Urls As String
                Get
                    Return _Urls
                End Get
                Set(value As String)
                    _Urls = value
                End Set
            End Property

        End Class

#End Region

#Region "HERE Traffic"

        ''' <summary>
        ''' Unlike the Highways England and Scotland classes, all three setters here compare before
        ''' storing and raise PropertyChanged, including IncidentRadiusKm.
        ''' </summary>
        Public Class HERETrafficSettingsClass
            Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
            End Sub

#End Region

            Private _ApiKey As String
            Public Property ApiKey As String
                Get
                    Return _ApiKey
                End Get
                Set(value As String)
                    ' Uses the same null-first guard as the OpenWeatherMap APIKey. While the field
                    ' is Nothing, any assignment stores and notifies; after that, only a
                    ' case-sensitive difference in the text does.
                    If _ApiKey Is Nothing OrElse Not _ApiKey.Equals(value) Then
                        _ApiKey = value
                        NotifyPropertyChanged("ApiKey")
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Has no initializer, so Language starts at the enum member with value 0.
            ''' </summary>
            Private _Language As HERELanguageEnum
            Public Property Language As HERELanguageEnum
                Get
                    Return _Language
                End Get
                Set(ByVal value As HERELanguageEnum)
                    If Not _Language.Equals(value) Then
                        _Language = value
                        NotifyPropertyChanged("Language")
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Defaults to 50 km.
            ''' </summary>
            Private _IncidentRadiusKm As Integer = 50
            ''' <summary>
            ''' Get or Set the radius in Kilometres from an established reference point (Loughborough) in which any incidents will be included
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property IncidentRadiusKm() As Integer
                Get
                    Return _IncidentRadiusKm
                End Get
                Set(ByVal value As Integer)
                    ' Notifies only when the number actually changes, for example from 50 to 75.
                    ' The setter accepts zero and negative values unchanged.
                    If Not _IncidentRadiusKm.Equals(value) Then
                        _IncidentRadiusKm = value
                        NotifyPropertyChanged("IncidentRadiusKm")
                    End If
                End Set
            End Property
        End Class

#End Region


#End Region

    End Class

#End Region

End Class
