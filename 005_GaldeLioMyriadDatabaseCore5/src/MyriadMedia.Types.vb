' Declares the nested delegates, enums and result structures that the MyriadMedia partial class
' uses for action events, write options, normalisation modes, expiry deletion results and
' item-type lookups. These types hold no logic of their own.
Imports System.ComponentModel

Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadMedia
  Implements IMedia, INotifyPropertyChanged

  Public Delegate Sub ActionEventEventHandler(ByVal sender As MyriadMedia, ByVal e As MyriadMediaActionEventArgs)
  Public Delegate Sub PreviewActionEventEventHandler(ByVal sender As MyriadMedia, ByVal e As MyriadMediaPreviewActionEventArgs)

  ''' <summary>
  ''' Each value is a single bit, so options combine with Or; for example, InhibitRecycle Or
  ''' BypassSecurity gives &amp;H6.
  ''' </summary>
  <Flags()> _
  Enum WriteMediaItemFlags
    None = &H0
    InhibitWriteHistory = &H1
    InhibitRecycle = &H2
    BypassSecurity = &H4
    InhibitAutoUpdateLastModified = &H8
    WriteMetadataToFile = &H2000
    SilentMode = &H8000
  End Enum

  Enum AddItemToDeckActionEnum
    Add
    Move
  End Enum

  ''' <summary>
  ''' The Order attribute numbers the modes 0 to 2, while their stored values run from -1 to 1.
  ''' </summary>
  Enum NormaliseModeEnum
    <EnumFunctions.EnumOrderAttribute(Order:=0)>
    <Description("No normalisation")>
    Disabled = -1

    <EnumFunctions.EnumOrderAttribute(Order:=1)>
    <Description("Peak normalise")>
    Peak = 0

    <EnumFunctions.EnumOrderAttribute(Order:=2)>
    <Description("RMS normalise")>
    RMS = 1

  End Enum

  <Flags()> _
  Public Enum ItemSourceFlags
    Unknown = 0
    ''' <summary>
    ''' An item submission - passed in as a mediaItem and InformationItem
    ''' </summary>
    MediaItemType = &H2

    ''' <summary>
    ''' Ranges is &amp;H3, which includes the &amp;H2 bit of MediaItemType, so a flag test for
    ''' MediaItemType also succeeds on Ranges.
    ''' </summary>
    Ranges = &H3
  End Enum

  Public Structure DeleteExpiredMediaResult
    Public ItemsDeleted As Integer
    Public FailedCount As Integer
    Public Success As Boolean
  End Structure

  Public Structure ReadItemTypeFromRangeResult
    Public Found As Boolean
    Public ItemType As MediaItemTypes
    Public IsSweeper As Boolean
  End Structure

  Public Structure ReadItemTypeResult
    Public MediaId As Integer
    Public MediaItem As MediaItem
    Public ItemSource As ItemSourceFlags
    Public ItemType As MediaItemTypes
    Public IsSweeper As Boolean

  End Structure

  ''' <summary>
  ''' Private, so only code inside MyriadMedia can return or check these outcomes.
  ''' </summary>
  Private Enum FillMediaItemResultEnum
    Failed
    Ok
    RelatedItemsRejected
  End Enum

End Class
