' Holds a tweet author's profile for serialization and display, either set directly or copied from
' a LinqToTwitter user, keeping screen names and banner URLs only when they are non-empty.
Imports System.Runtime.Serialization
Imports System.Windows.Media

Namespace SmartInfo
<DataContract()> Public Class TwitterUserItemClass

	<DataMember(EmitDefaultValue:=False)> Public Property Name As String
	<DataMember(EmitDefaultValue:=False)> Public Property ScreenName As String
	<DataMember(EmitDefaultValue:=False)> Public Property Description As String
	<DataMember(EmitDefaultValue:=False)> Public Property ProfileImageUrl As String
	<DataMember(EmitDefaultValue:=False)> Public Property ProfileBannerUrl As String
	''' <summary>
	''' This is not a data member, so it is never serialized; it stays LightBlue unless the profile
	''' color converts.
	''' </summary>
	Public Property ProfileBackgroundBrush As Brush = Brushes.LightBlue

	<DataMember(EmitDefaultValue:=False)> Public Property FollowersCount As Integer
	<DataMember(EmitDefaultValue:=False)> Public Property Verified As Boolean

	Public Sub New()
	End Sub

	Public Sub New(fromUser As LinqToTwitter.User)
		If fromUser Is Nothing Then Return

		With fromUser
			Name = .Name
			' Prefers ScreenName and falls back to ScreenNameResponse; VB string comparison treats
			' Nothing as empty, so neither is used unless it is non-empty.
			If .ScreenName > "" Then
				ScreenName = .ScreenName
			ElseIf .ScreenNameResponse > "" Then
				ScreenName = .ScreenNameResponse
			End If
			Description = .Description
			ProfileImageUrl = .ProfileImageUrl
			If .ProfileBannerUrl > "" Then
				ProfileBannerUrl = String.Concat(.ProfileBannerUrl, "/300x100")
			End If
			Try
				' A color such as FFCC00 becomes #FFCC00; if the conversion throws, the brush
				' keeps its default.
				ProfileBackgroundBrush = New BrushConverter().ConvertFrom("#" & .ProfileBackgroundColor)
			Catch ex As Exception
            End Try
			FollowersCount = .FollowersCount
			Verified = .Verified
		End With

	End Sub

End Class
End Namespace
