' Holds one tweet as a serialization data contract; members still at their defaults, such as a
' zero retweet count or a missing user, are left out of the output.
Imports System.Runtime.Serialization

Namespace SmartInfo
<DataContract()> Public Class TwitterTweetItemClass

	<DataMember(EmitDefaultValue:=False)> Public Property CreatedDateUtc As Date
	<DataMember(EmitDefaultValue:=False)> Public Property User As TwitterUserItemClass
	<DataMember(EmitDefaultValue:=False)> Public Property MediaEntityUrls As List(Of String)
	<DataMember(EmitDefaultValue:=False)> Public Property Text As String
	<DataMember(EmitDefaultValue:=False)> Public Property RetweetCount As Integer

	Public Sub New()
	End Sub

End Class
End Namespace
