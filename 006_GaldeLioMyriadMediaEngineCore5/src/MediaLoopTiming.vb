Imports System.Runtime.Serialization
Imports GaldeLio.Common5

''' <summary>
''' A loop inside a media item: the player repeats Start to End up to MaxLoops times (0 for no
''' limit) while the loop is enabled for playback.
''' </summary>
<DataContract()>
Public Class MediaLoopTiming
    Inherits MediaTiming

    <DataMember(EmitDefaultValue:=False)>
    Public Property MaxLoops As Integer

    <DataMember()>
    Public Property IsEnabledInPlayback As Boolean = True

    <DataMember(EmitDefaultValue:=False)>
    Public Property Caption As String

    ''' <summary>
    ''' A loopInfo element holding the timing, the loop count, the enabled flag and the caption.
    ''' </summary>
    Public Overrides Function GetXml() As XElement
        Return <loopInfo>
                   <%= MyBase.GetXml().Elements() %>
                   <%= If(MaxLoops = 0, Nothing, <maxLoops><%= ModGeneral.ToInvariantString(MaxLoops) %></maxLoops>) %>
                   <%= If(IsEnabledInPlayback, Nothing, <enabled>false</enabled>) %>
                   <%= If(String.IsNullOrWhiteSpace(Caption), Nothing, <caption><%= Caption %></caption>) %>
               </loopInfo>
    End Function

    Public Overrides Function SetXml(loopX As XElement) As Boolean
        If Not MyBase.SetXml(loopX) Then Return False
        MaxLoops = XmlFn.ReadSettingFromXml(Of Integer)(loopX, "maxLoops", MaxLoops)
        IsEnabledInPlayback = XmlFn.ReadSettingFromXml(Of Boolean)(loopX, "enabled", IsEnabledInPlayback)
        Caption = XmlFn.ReadSettingFromXml(loopX, "caption", If(Caption, ""))
        Return True
    End Function

End Class
