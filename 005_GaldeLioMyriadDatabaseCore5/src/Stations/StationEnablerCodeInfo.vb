' Holds one station's enabler code state as a bindable object. Setting AuthenticationData parses
' an XML document and takes the station name and a comma-separated features code from it. The
' private FeaturesCode setter then turns that code into separate Boolean feature flags and
' Anywhere News limits. Every setter raises PropertyChanged only when its value actually changes,
' and derived properties are notified alongside the values they read. The Friend constructor
' starts this chain from a StationEnablerCodeManager. HasFeatureEnabled and the AvailableFeatures
' properties only read the flags the chain produces.
Imports System.ComponentModel
Imports System.Xml.Linq
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.XmlHelper

Namespace Stations
Public Class StationEnablerCodeInfo

  Implements INotifyPropertyChanged

  Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
  ''' <summary>
  ''' Setters pass property names as string literals, so renaming a property also means changing the
  ''' string passed here, or bindings silently stop updating.
  ''' </summary>
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  ''' <summary>
  ''' Leaves every flag False, StationName as an empty string and all dates Nothing.
  ''' </summary>
  Public Sub New()
    ' Do nothing
  End Sub
  ''' <summary>
  ''' AuthenticationData is assigned after ExpiryDateUtc, and its setter fills StationName,
  ''' FeaturesCode and every feature flag. A Nothing manager gives a default object, but the read
  ''' date is still stamped.
  ''' </summary>
  Friend Sub New(stationEnablerCodeManager As StationEnablerCodeManager)
    If stationEnablerCodeManager IsNot Nothing Then
      With stationEnablerCodeManager
        Me.ExpiryDateUtc = .ExpiryDateUtc
        Me.AuthenticationData = .AuthenticationData
        Me.LastAuthenticatedUtc = .LastAuthenticatedUtc
      End With
    End If
    UpdateLastReadDate()
  End Sub

#Region "LastReadDateUtc"
  Private _LastReadDateUtc As Date?
  Public Property LastReadDateUtc As Date?
    Get
      Return _LastReadDateUtc
    End Get
    Private Set(value As Date?)
      ' For a Date? the Is Nothing test is true when it has no value, so the first assignment
      ' always stores and notifies, even when the new value is also Nothing.
      If _LastReadDateUtc Is Nothing OrElse Not _LastReadDateUtc.Equals(value) Then
        _LastReadDateUtc = value
        NotifyPropertyChanged("LastReadDateUtc")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Public, so callers can re-stamp the read time to the current UTC instant; each call normally
  ''' raises a change.
  ''' </summary>
  Public Sub UpdateLastReadDate()
    Me.LastReadDateUtc = Date.UtcNow
  End Sub
#End Region

#Region "AuthenticationData"
  Private _AuthenticationData As String
  Public Property AuthenticationData As String
    Get
      Return _AuthenticationData
    End Get
    Set(value As String)
      ' A Nothing current value always passes, so the first assignment always parses.
      ' String.Equals is an ordinal, case-sensitive comparison.
      If _AuthenticationData Is Nothing OrElse Not _AuthenticationData.Equals(value) Then
        _AuthenticationData = value
        If Not String.IsNullOrWhiteSpace(_AuthenticationData) Then
          ' Any parse failure is swallowed. AuthenticationData still holds the new text and is
          ' notified, while StationName and FeaturesCode keep their previous values.
          Try
            Dim authenticationElement As XElement = XElement.Parse(_AuthenticationData)
            If authenticationElement IsNot Nothing Then
              ' Only direct children of the root are searched, and licenseName wins over
              ' stationName. For example,
              ' <a><stationName>X</stationName><features>ANYPLUS</features></a> gives StationName
              ' "X" and FeaturesCode "ANYPLUS".
              Dim stationElement As XElement = authenticationElement.Elements("licenseName").FirstOrDefault()
              If stationElement Is Nothing Then stationElement = authenticationElement.Elements("stationName").FirstOrDefault
              ' If neither name element exists, StationName is left as it was, not cleared; the
              ' same applies to FeaturesCode when there is no features element.
              If stationElement IsNot Nothing Then Me.StationName = stationElement.Value
              Dim featuresElement As XElement = authenticationElement.Elements("features").FirstOrDefault()
              If featuresElement IsNot Nothing Then Me.FeaturesCode = featuresElement.Value
            End If
          Catch ex As Exception
          End Try
        Else
          ' Blank data clears both values. Because the FeaturesCode setter re-runs whenever the
          ' old code is Nothing, every feature flag is then forced back to False.
          Me.StationName = Nothing
          Me.FeaturesCode = Nothing
        End If
        NotifyPropertyChanged("AuthenticationData")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Returns True only if each requested bit among the nine checked here has its property enabled;
  ''' any other bits, and a zero argument, give True. For example, asking for SplitBreaks Or
  ''' SplitGroups with only SplitBreaks on gives False. The AnywherePlayoutRemote bit is answered by
  ''' AnywherePro.
  ''' </summary>
  Public Function HasFeatureEnabled(ByVal features As EnablerCodeFeaturesFlags) As Boolean
    If (features And EnablerCodeFeaturesFlags.PlayoutRemotePro) <> 0 AndAlso Not Me.PlayoutRemotePro Then Return False
    If (features And EnablerCodeFeaturesFlags.AnywhereNews) <> 0 AndAlso Not Me.AnywhereNews Then Return False
    If (features And EnablerCodeFeaturesFlags.AnywherePlus) <> 0 AndAlso Not Me.AnywherePlus Then Return False
    If (features And EnablerCodeFeaturesFlags.AnywherePlayoutRemote) <> 0 AndAlso Not Me.AnywherePro Then Return False
    If (features And EnablerCodeFeaturesFlags.SchedulePlus) <> 0 AndAlso Not Me.SchedulePlus Then Return False
    If (features And EnablerCodeFeaturesFlags.AnywhereSchedule) <> 0 AndAlso Not Me.AnywhereSchedule Then Return False
    If (features And EnablerCodeFeaturesFlags.OCPPro) <> 0 AndAlso Not Me.OcpPro Then Return False
    If (features And EnablerCodeFeaturesFlags.SplitBreaks) <> 0 AndAlso Not Me.SplitBreaks Then Return False
    If (features And EnablerCodeFeaturesFlags.SplitGroups) <> 0 AndAlso Not Me.SplitGroups Then Return False
    Return True
  End Function
#End Region

#Region "FeaturesCode"
  Private _FeaturesCode As String
  Public Property FeaturesCode As String
    Get
      Return _FeaturesCode
    End Get
    Private Set(value As String)
      If _FeaturesCode Is Nothing OrElse Not _FeaturesCode.Equals(value) Then
        _FeaturesCode = value
        Dim schedulePlusEnabled As Boolean = False
        Dim anywhereNewsEnabled As Boolean = False
        ' Both limits stay 0 unless an ANYNEWS item carries ncu or nus parts.
        Dim maxConcurrentUsers As Integer
        Dim maxUserSession As Integer
        Dim anywherePlusEnabled As Boolean = False
        Dim anywhereProEnabled As Boolean = False
        Dim playoutRemoteProEnabled As Boolean = False
        Dim anySchedule As Boolean = False
        Dim ocpPro As Boolean = False
        Dim splitBreaks As Boolean = False
        Dim splitGroups As Boolean = False
        Dim engineHostEnabled As Boolean = False

        ' VB string comparison treats Nothing as an empty string, so a Nothing code skips parsing
        ' and every flag below is set False.
        If _FeaturesCode > "" Then
          ' Feature codes are split by commas
          Dim data() As String = _FeaturesCode.Split(","c)
          ' Items are not trimmed, so in "ANYPLUS, SPLBRK" the second item " SPLBRK" matches
          ' nothing. Unrecognised items are ignored, and within one item only the first matching
          ' branch applies.
          For Each item As String In data
            ' Both the short codes (SCHPRO, SCHPLUS) and the long-name prefixes turn on the same
            ' SchedulePlus flag.
            If item.Equals("SCHPRO", StringComparison.InvariantCultureIgnoreCase) OrElse item.StartsWith("SchedulePro", StringComparison.InvariantCultureIgnoreCase) Then
              schedulePlusEnabled = True
            ElseIf item.Equals("SCHPLUS", StringComparison.InvariantCultureIgnoreCase) OrElse item.StartsWith("SchedulePlus", StringComparison.InvariantCultureIgnoreCase) Then
              schedulePlusEnabled = True
            ElseIf item.Equals("ANYPLUS", StringComparison.InvariantCultureIgnoreCase) Then
              anywherePlusEnabled = True
            ElseIf item.Equals("ANYREM", StringComparison.InvariantCultureIgnoreCase) OrElse item.Equals("ANYPRO", StringComparison.InvariantCultureIgnoreCase) OrElse item.StartsWith("PlayoutRemoteAnywhere", StringComparison.InvariantCultureIgnoreCase) Then
              anywhereProEnabled = True
            ElseIf item.StartsWith("ANYNEWS", StringComparison.InvariantCultureIgnoreCase) Then
              anywhereNewsEnabled = True
              ' The item is split on hyphens, and Substring(4) skips a three-letter key plus one
              ' separator character. For example, "ANYNEWS-ncu=5-nus=2" gives 5 concurrent users
              ' and 2 sessions. Val reads only the leading digits, and a later part of the same
              ' kind overwrites an earlier one.
              Dim newsItems() As String = item.Split("-"c)
              For Each newsItem As String In newsItems
                If newsItem.StartsWith("ncu", StringComparison.InvariantCultureIgnoreCase) Then
                  maxConcurrentUsers = CInt(Val(newsItem.Substring(4)))
                ElseIf newsItem.StartsWith("nus", StringComparison.InvariantCultureIgnoreCase) Then
                  maxUserSession = CInt(Val(newsItem.Substring(4)))
                End If
              Next
            ElseIf item.Equals("REMPRO", StringComparison.InvariantCultureIgnoreCase) OrElse item.StartsWith("PlayoutRemotePro", StringComparison.InvariantCultureIgnoreCase) Then
              playoutRemoteProEnabled = True
            ElseIf item.Equals("ENGHST", StringComparison.InvariantCultureIgnoreCase) Then
              engineHostEnabled = True
            ElseIf item.Equals("ANYSCH", StringComparison.InvariantCultureIgnoreCase) OrElse item.StartsWith("ScheduleAnywhere", StringComparison.InvariantCultureIgnoreCase) Then
              anySchedule = True
            ElseIf item.Equals("OCPPRO", StringComparison.InvariantCultureIgnoreCase) OrElse item.StartsWith("OcpPro", StringComparison.InvariantCultureIgnoreCase) Then
              ocpPro = True
            ElseIf item.Equals("SPLBRK", StringComparison.InvariantCultureIgnoreCase) Then
              splitBreaks = True
            ElseIf item.Equals("SPLGRP", StringComparison.InvariantCultureIgnoreCase) Then
              splitGroups = True
            End If
          Next
        End If

        ' Every flag is reassigned from the locals, so any feature missing from the new code is
        ' switched off. Each property raises its own notification.
        Me.PlayoutEngineHost = engineHostEnabled
        Me.SchedulePlus = schedulePlusEnabled
        Me.AnywhereNews = anywhereNewsEnabled
        ' When Anywhere News is off, both limits keep their previous values instead of going back
        ' to zero.
        If Me.AnywhereNews Then
          Me.AnywhereNewsMaxConcurrentUsers = maxConcurrentUsers
          Me.AnywhereNewsUserMaxSessions = maxUserSession
        End If
        Me.AnywherePlus = anywherePlusEnabled
        Me.AnywherePro = anywhereProEnabled
        Me.PlayoutRemotePro = playoutRemoteProEnabled
        Me.AnywhereSchedule = anySchedule
        Me.OcpPro = ocpPro
        Me.SplitBreaks = splitBreaks
        Me.SplitGroups = splitGroups

        NotifyPropertyChanged("FeaturesCode")
        ' AvailableFeatures has no setter and is built from the flags, so bindings learn it
        ' changed only from this explicit notification.
        NotifyPropertyChanged("AvailableFeatures")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Reads the backing fields directly, in a fixed order. A blank code gives a one-item placeholder
  ''' list, while a non-blank code with no recognised items gives an empty list. With news enabled
  ''' and 5 concurrent users, the entry reads "Anywhere News (5 users)".
  ''' </summary>
  Public Function GetAvailableFeaturesList() As List(Of String)
    If String.IsNullOrWhiteSpace(_FeaturesCode) Then Return New List(Of String) From {"No extra features enabled"}
    Dim result As New List(Of String)
    If _PlayoutEngineHost Then result.Add("Playout Engine Host")
    If _AnywherePlus Then result.Add("Anywhere Plus")
    If _AnywherePro Then result.Add("Anywhere Pro")
    If _AnywhereNews Then
      Dim line As String = "Anywhere News"
      line &= String.Format(" ({0} users)", _AnywhereNewsMaxConcurrentUsers)
      result.Add(line)
    End If
    If _AnywhereSchedule Then result.Add("Anywhere Schedule")
    If _SplitBreaks Then result.Add("Split Advert Breaks")
    If _SplitGroups Then result.Add("Split Groups")
    If _OcpPro Then result.Add("Myriad OCP Pro")
    If _PlayoutRemotePro Then result.Add("Playout Remote Pro")
    If _SchedulePlus Then result.Add("Schedule Plus")
    Return result
  End Function

  Public ReadOnly Property AvailableFeatures As String
    Get
      ' The empty-string case arises only when the code has text but no recognised items. A comma
      ' followed by CRLF puts each feature on its own line.
      If String.IsNullOrWhiteSpace(_FeaturesCode) Then Return "No extra features enabled"
      Dim features As List(Of String) = GetAvailableFeaturesList()
      If features.Count = 0 Then Return ""
      Return String.Join("," & vbCrLf, features)
    End Get
  End Property

  Public ReadOnly Property AvailableFeaturesLine As String
    Get
      ' Same rules as AvailableFeatures, but all features go on one line, separated by ", ".
      If String.IsNullOrWhiteSpace(_FeaturesCode) Then Return "No extra features enabled"
      Dim features As List(Of String) = GetAvailableFeaturesList()
      If features.Count = 0 Then Return ""
      Return String.Join(", ", features)
    End Get
  End Property

#End Region

#Region "PlayoutEngineHost"
  ''' <summary>
  ''' This and the other Boolean feature properties are publicly settable, but the next FeaturesCode
  ''' change overwrites any value set by hand.
  ''' </summary>
  Private _PlayoutEngineHost As Boolean = False
  Public Property PlayoutEngineHost As Boolean
    Get
      Return _PlayoutEngineHost
    End Get
    Set(value As Boolean)
      If Not _PlayoutEngineHost.Equals(value) Then
        _PlayoutEngineHost = value
        NotifyPropertyChanged("PlayoutEngineHost")
      End If
    End Set
  End Property
#End Region

#Region "SchedulePlus"
  Private _SchedulePlus As Boolean = False
  Public Property SchedulePlus As Boolean
    Get
      Return _SchedulePlus
    End Get
    Set(value As Boolean)
      If Not _SchedulePlus.Equals(value) Then
        _SchedulePlus = value
        NotifyPropertyChanged("SchedulePlus")
      End If
    End Set
  End Property
#End Region

#Region "AnywhereSchedule"
  Private _AnywhereSchedule As Boolean = False
  Public Property AnywhereSchedule As Boolean
    Get
      Return _AnywhereSchedule
    End Get
    Set(value As Boolean)
      If Not _AnywhereSchedule.Equals(value) Then
        _AnywhereSchedule = value
        NotifyPropertyChanged("AnywhereSchedule")
      End If
    End Set
  End Property
#End Region

#Region "OcpPro"
  Private _OcpPro As Boolean = False
  Public Property OcpPro As Boolean
    Get
      Return _OcpPro
    End Get
    Set(value As Boolean)
      If Not _OcpPro.Equals(value) Then
        _OcpPro = value
        NotifyPropertyChanged("OcpPro")
      End If
    End Set
  End Property
#End Region

#Region "SplitBreaks"
  Private _SplitBreaks As Boolean
  Public Property SplitBreaks As Boolean
    Get
      Return _SplitBreaks
    End Get
    Set(value As Boolean)
      If Not _SplitBreaks.Equals(value) Then
        _SplitBreaks = value
        NotifyPropertyChanged("SplitBreaks")
      End If
    End Set
  End Property
#End Region

#Region "SplitGroups"
  Private _SplitGroups As Boolean
  Public Property SplitGroups As Boolean
    Get
      Return _SplitGroups
    End Get
    Set(value As Boolean)
      If Not _SplitGroups.Equals(value) Then
        _SplitGroups = value
        NotifyPropertyChanged("SplitGroups")
      End If
    End Set
  End Property
#End Region

#Region "AnywherePlayoutRemote"
  ''' <summary>
  ''' With the error flag set to True, any compiled reference fails to build; at run time it simply
  ''' forwards to AnywherePro.
  ''' </summary>
  <Obsolete("Use AnywherePro property instead", True)>
  Public Property AnywherePlayoutRemote As Boolean
    Get
      Return Me.AnywherePro
    End Get
    Set(value As Boolean)
      Me.AnywherePro = value
    End Set
  End Property
#End Region

#Region "AnywherePlus"
  Private _AnywherePlus As Boolean
  Public Property AnywherePlus As Boolean
    Get
      Return _AnywherePlus
    End Get
    Set(value As Boolean)
      If Not _AnywherePlus.Equals(value) Then
        _AnywherePlus = value
        NotifyPropertyChanged("AnywherePlus")
      End If
    End Set
  End Property
#End Region

#Region "AnywherePro"
  Private _AnywherePro As Boolean = False
  Public Property AnywherePro As Boolean
    Get
      Return _AnywherePro
    End Get
    Set(value As Boolean)
      If Not _AnywherePro.Equals(value) Then
        _AnywherePro = value
        NotifyPropertyChanged("AnywherePro")
      End If
    End Set
  End Property
#End Region

#Region "AnywhereNews"
  Private _AnywhereNews As Boolean = False
  Public Property AnywhereNews As Boolean
    Get
      Return _AnywhereNews
    End Get
    Set(value As Boolean)
      If Not _AnywhereNews.Equals(value) Then
        _AnywhereNews = value
        NotifyPropertyChanged("AnywhereNews")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Updated from FeaturesCode only while AnywhereNews is enabled.
  ''' </summary>
  Private _AnywhereNewsMaxConcurrentUsers As Integer
  Public Property AnywhereNewsMaxConcurrentUsers As Integer
    Get
      Return _AnywhereNewsMaxConcurrentUsers
    End Get
    Set(value As Integer)
      If Not _AnywhereNewsMaxConcurrentUsers.Equals(value) Then
        _AnywhereNewsMaxConcurrentUsers = value
        NotifyPropertyChanged("AnywhereNewsMaxConcurrentUsers")
      End If
    End Set
  End Property

  Private _AnywhereNewsUserMaxSessions As Integer
  Public Property AnywhereNewsUserMaxSessions As Integer
    Get
      Return _AnywhereNewsUserMaxSessions
    End Get
    Set(value As Integer)
      If Not _AnywhereNewsUserMaxSessions.Equals(value) Then
        _AnywhereNewsUserMaxSessions = value
        NotifyPropertyChanged("AnywhereNewsUserMaxSessions")
      End If
    End Set
  End Property

#End Region

#Region "PlayoutRemotePro"
  Private _PlayoutRemotePro As Boolean = False
  Public Property PlayoutRemotePro As Boolean
    Get
      Return _PlayoutRemotePro
    End Get
    Set(value As Boolean)
      If Not _PlayoutRemotePro.Equals(value) Then
        _PlayoutRemotePro = value
        NotifyPropertyChanged("PlayoutRemotePro")
      End If
    End Set
  End Property
#End Region

#Region "StationName"
  ''' <summary>
  ''' Starts as an empty string, but becomes Nothing when blank authentication data is assigned.
  ''' </summary>
  Private _StationName As String = ""
  Public Property StationName As String
    Get
      Return _StationName
    End Get
    Set(value As String)
      If _StationName Is Nothing OrElse Not _StationName.Equals(value) Then
        _StationName = value
        NotifyPropertyChanged("StationName")
      End If
    End Set
  End Property
#End Region

#Region "ExpiryDateUtc"
  Private _ExpiryDateUtc As Date?
  Public Property ExpiryDateUtc As Date?
    Get
      Return _ExpiryDateUtc
    End Get
    Private Set(value As Date?)
      ' Nullable Equals compares both presence and value, so going from Nothing to Nothing raises
      ' nothing. HasExpired is derived from this field, so it is notified as well.
      If Not _ExpiryDateUtc.Equals(value) Then
        _ExpiryDateUtc = value
        NotifyPropertyChanged("ExpiryDateUtc")
        NotifyPropertyChanged("HasExpired")
      End If
    End Set
  End Property
  ''' <summary>
  ''' No expiry date means it never expires. The comparison runs on each read against the current
  ''' UTC time, so the result can flip without any notification; an expiry one hour in the past
  ''' reads True.
  ''' </summary>
  Public ReadOnly Property HasExpired As Boolean
    Get
      If Not _ExpiryDateUtc.HasValue Then Return False
      Return Date.UtcNow > _ExpiryDateUtc.Value
    End Get
  End Property
#End Region

#Region "LastAuthenticatedUtc"
  Private _LastAuthenticatedUtc As Date?
  Public Property LastAuthenticatedUtc As Date?
    Get
      Return _LastAuthenticatedUtc
    End Get
    Set(value As Date?)
      ' Same rule as LastReadDateUtc: while there is no value, any assignment stores and notifies.
      If _LastAuthenticatedUtc Is Nothing OrElse Not _LastAuthenticatedUtc.Equals(value) Then
        _LastAuthenticatedUtc = value
        NotifyPropertyChanged("LastAuthenticatedUtc")
      End If
    End Set
  End Property
#End Region

End Class
End Namespace
