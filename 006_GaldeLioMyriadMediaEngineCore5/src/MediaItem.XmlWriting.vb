' Serialises a media item into a single XML element, reading the backing fields declared elsewhere
' in the partial class and the collection properties alongside them. Each optional value is
' written through an inline conditional that yields Nothing when the value is blank, zero or
' unset, and LINQ to XML drops Nothing content, so those elements are simply left out. A few
' elements are always written: the guid, the title wrapper, the artists wrapper and the timings
' block with its total length. Nested objects such as loops, attributes, notes, images and
' scheduling supply their own XML through their GetXml or Xml members, and this method only wraps
' them.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Media
Imports System.Xml
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports Newtonsoft.Json

Partial Public Class MediaItem
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Builds a new XElement on every read, so the result does not track later changes to the item.
    ''' The fieldContents argument changes only three things. The two location elements are reduced
    ''' to a bare file name when it is DeLocalised, so "C:\media\a.wav" is written as "a.wav". The
    ''' same argument is also passed on to each image's GetXml. Every other element is written the
    ''' same way whatever value is given.
    ''' </summary>
    Public ReadOnly Property Xml(fieldContents As FieldContentsTypeEnum) As XElement
        Get
            ' Collections are numbered from 1 through the index attribute. The first of three
            ' artists is written as index="1" and read from _Artists(0). An artist is skipped only
            ' when its name is blank and its id is 0. An album is written when either its title or
            ' its id is set. The colour conditions Not (Not a Or b) come down to a And Not b, so a
            ' colour is written only when custom colours are on and it differs from its default.
            ' Dates are converted to UTC. A null or zero first-release year is left out. Intro,
            ' hook and media length copy the descendants of their own GetXml result, which drops
            ' that result's root element. The extro appears only when its start differs from the
            ' media length's end. Timespans use the "c" format, such as "00:03:25.5000000". Custom
            ' fields use the dictionary key as the index.
            Return <mediaItem contentType=<%= _ContentType.ToString() %> type=<%= Me(ItemDescriptionTypeEnum.Xml) %>>
                           <%= If(_MediaId <> 0, <mediaId><%= ModGeneral.ToInvariantString(_MediaId) %></mediaId>, Nothing) %>
                           <guid><%= Guid.ToString() %></guid>
                           <%= If(String.IsNullOrWhiteSpace(_ExternalReference), Nothing, XmlFn.ToXElement(_ExternalReference, "externalReference")) %>
                           <%= If(String.IsNullOrWhiteSpace(_CutId), Nothing, XmlFn.ToXElement(_CutId, "cutID")) %>
                           <%= If(Not String.IsNullOrWhiteSpace(_MediaLocation), <mediaLocation><%= If(fieldContents = FieldContentsTypeEnum.DeLocalised, Path.GetFileName(_MediaLocation), _MediaLocation) %></mediaLocation>, Nothing) %>
                           <%= If(Not String.IsNullOrWhiteSpace(_OriginalMediaLocation), <originalMediaLocation><%= If(fieldContents = FieldContentsTypeEnum.DeLocalised, Path.GetFileName(_OriginalMediaLocation), _OriginalMediaLocation) %></originalMediaLocation>, Nothing) %>
                           <%= If(_IsSweeper, <isSweeper><%= XmlConvert.ToString(_IsSweeper) %></isSweeper>, Nothing) %>
                           <%= If(_Revision <> 0, <revision><%= XmlConvert.ToString(_Revision) %></revision>, Nothing) %>
                           <title>
                               <title><%= ItemTitle %></title>
                               <%= If(_ItemTitleId <> 0, <id><%= _ItemTitleId %></id>, Nothing) %>
                           </title>
                           <%= If(Not String.IsNullOrWhiteSpace(_ForceItemSubTitle), <forceItemSubTitle><%= _ForceItemSubTitle %></forceItemSubTitle>, Nothing) %>
                           <%= If(Not String.IsNullOrWhiteSpace(_ItemDescription), <itemDescription><%= _ItemDescription %></itemDescription>, Nothing) %>
                           <%= If(Not String.IsNullOrWhiteSpace(_DisplayAs), <displayAs><%= _DisplayAs %></displayAs>, Nothing) %>
                           <%= If(Not String.IsNullOrWhiteSpace(_DisplayBy), <displayBy><%= _DisplayBy %></displayBy>, Nothing) %>
                           <artists>
                               <%= Enumerable.Range(1, Artists.Count).Select(
                                   Function(i)
                                       If Not (String.IsNullOrWhiteSpace(_Artists(i - 1).ArtistName) And _Artists(i - 1).ArtistId = 0) Then
                                           Return <artist index=<%= i %>>
                                                      <%= If(Not String.IsNullOrWhiteSpace(_Artists(i - 1).ArtistName), <name><%= _Artists(i - 1).ArtistName %></name>, Nothing) %>
                                                      <%= If(_Artists(i - 1).ArtistId <> 0, <id><%= _Artists(i - 1).ArtistId %></id>, Nothing) %>
                                                  </artist>
                                       End If
                                       Return Nothing
                                   End Function) %>
                           </artists>
                           <%= If(Not (String.IsNullOrWhiteSpace(_AlbumTitle) And _AlbumId = 0),
                               <album>
                                   <title><%= AlbumTitle %></title>
                                   <%= If(_AlbumId <> 0, <id><%= _AlbumId %></id>, Nothing) %>
                               </album>, Nothing) %>
                           <%= If(AudioFormat IsNot Nothing, <audioFormat><%= _AudioFormat.LegacySerialisation %></audioFormat>, Nothing) %>
                           <%= If(Not (Not _UseCustomColors Or _BackColor = DefaultBackColor), <backColor><%= _BackColor.ToString() %></backColor>, Nothing) %>
                           <%= If(Not (Not _UseCustomColors Or _TextColor = DefaultTextColor), <textColor><%= _TextColor.ToString() %></textColor>, Nothing) %>
                           <%= If(Not String.IsNullOrWhiteSpace(_IngestCategoryName), <categoryName><%= _IngestCategoryName %></categoryName>, Nothing) %>
                           <%= If(ItemAttributes IsNot Nothing AndAlso ItemAttributes.Count > 0,
                               <itemAttributes><%= ItemAttributes.Select(Function(a) a.GetXml()) %></itemAttributes>, Nothing) %>
                           <%= If(Not _StartDateTime.HasValue, Nothing, <startDateTime><%= XmlConvert.ToString(_StartDateTime.Value, XmlDateTimeSerializationMode.Utc) %></startDateTime>) %>
                           <%= If(Not _EndDateTime.HasValue, Nothing, <endDateTime><%= XmlConvert.ToString(_EndDateTime.Value, XmlDateTimeSerializationMode.Utc) %></endDateTime>) %>
                           <%= If(Not _DeleteDateTime.HasValue, Nothing, <deleteDateTime><%= XmlConvert.ToString(_DeleteDateTime.Value, XmlDateTimeSerializationMode.Utc) %></deleteDateTime>) %>
                           <%= If(_FirstReleaseYear.GetValueOrDefault() <> 0, <firstReleaseYear><%= ModGeneral.ToInvariantString(_FirstReleaseYear.Value) %></firstReleaseYear>, Nothing) %>
                           <timings>
                               <%= If(_MediaLength.HasSettings(), <mediaLength><%= _MediaLength.GetXml().Descendants() %></mediaLength>, Nothing) %>
                               <%= If(_Intro.HasSettings(), <intro><%= _Intro.GetXml().Descendants() %></intro>, Nothing) %>
                               <%= If(_Hook.HasSettings(), <hook><%= _Hook.GetXml().Descendants() %></hook>, Nothing) %>
                               <%= If(Loops.Count > 0, <loops><%= Loops.Select(Function(l) l.GetXml()) %></loops>, Nothing) %>
                               <%= If(Not _Extro.Start = _MediaLength.End, <extro><%= _Extro.GetStartXml() %></extro>, Nothing) %>
                               <%= If(_ReferenceLength <> TimeSpan.Zero, <referenceLength><%= _ReferenceLength.ToString("c") %></referenceLength>, Nothing) %>
                               <totalLength><%= _TotalLength.ToString("c") %></totalLength>
                           </timings>
                           <%= If(_TimeStretchOption = 0, Nothing, XmlFn.ToXElement(_TimeStretchOption, "timeStretchOption")) %>
                           <%= If(String.IsNullOrWhiteSpace(_CommandText), Nothing, XmlFn.ToXElementCData(_CommandText, "commandText")) %>
                           <%= If(RelatedMediaItems.Count > 0,
                               <relatedMediaItems>
                                   <%= Enumerable.Range(1, RelatedMediaItems.Count).Select(
                                       Function(i) <item index=<%= i %>>
                                                       <mediaId><%= _RelatedMediaItems(i - 1).MediaId %></mediaId>
                                                   </item>) %>
                               </relatedMediaItems>, Nothing) %>
                           <%= If(NowPlayingItems.Count > 0,
                               <nowPlayingItems>
                                   <%= Enumerable.Range(1, NowPlayingItems.Count).Select(
                                       Function(i) <item index=<%= i %>><%= NowPlayingItems(i - 1).GetXml().Descendants() %></item>) %>
                               </nowPlayingItems>, Nothing) %>
                           <%= _Copyright?.Xml %>
                           <%= If(CustomFields IsNot Nothing AndAlso CustomFields.Count > 0,
                               <customFields>
                                   <%= CustomFields.Select(
                                       Function(f) <item index=<%= f.Key %>>
                                                       <value><%= f.Value %></value>
                                                   </item>) %>
                               </customFields>, Nothing) %>
                           <%= If(String.IsNullOrWhiteSpace(_OutCue), Nothing, XmlFn.ToXElementCData(_OutCue, "outCue")) %>
                           <%= If(_Ending <> 0, <ending><%= EndingDescription(ItemDescriptionTypeEnum.Xml) %></ending>, Nothing) %>
                           <%= If(Not _CreatedDateTime.HasValue, Nothing, XmlFn.ToXElement(_CreatedDateTime.Value, "created")) %>
                           <%= If(Not _LastModifiedDateTime.HasValue, Nothing, XmlFn.ToXElement(_LastModifiedDateTime.Value, "lastModified")) %>
                           <%= If(String.IsNullOrWhiteSpace(_TemporaryReference), Nothing, XmlFn.ToXElementCData(TemporaryReference, "temporaryReference")) %>
                           <%= If(Notes IsNot Nothing AndAlso Notes.Count > 0,
                               <notes><%= Notes.Select(Function(n) n.Xml) %></notes>, Nothing) %>
                           <%= If(ImageLocations IsNot Nothing AndAlso ImageLocations.Count > 0,
                               <images><%= ImageLocations.Select(Function(image) image.GetXml(fieldContents)) %></images>, Nothing) %>
                           <%= If(ItemScheduling IsNot Nothing AndAlso ItemScheduling.Count > 0,
                               <scheduling><%= ItemScheduling.Values.Select(Function(s) s.GetXml()) %></scheduling>, Nothing) %>
                       </mediaItem>
        End Get
    End Property

End Class
