' Holds one Wikipedia search result for serialization and builds a bitmap from its Image URL the
' first time it is read.
Imports System.Runtime.Serialization
Imports System.Windows.Media.Imaging

Namespace SmartInfo
<DataContract()> Public Class WikipediaResultItemClass

	<DataMember(EmitDefaultValue:=False)> Public Property Text As String
	<DataMember(EmitDefaultValue:=False)> Public Property Url As String
	<DataMember(EmitDefaultValue:=False)> Public Property Description As String
	<DataMember(EmitDefaultValue:=False)> Public Property Image As String

	Private _ImageBitmap As BitmapImage = Nothing
	Public ReadOnly Property ImageBitmap As BitmapImage
		Get
			' A blank Image gives Nothing; otherwise the first successful load is cached, and a
			' failed load leaves it Nothing so later reads try again.
			If String.IsNullOrWhiteSpace(Image) Then Return Nothing
			If _ImageBitmap Is Nothing Then
				Try
					_ImageBitmap = New BitmapImage(New Uri(Image))
				Catch ex As Exception

				End Try
			End If
			Return _ImageBitmap
		End Get
	End Property

	Public Sub New()
	End Sub

End Class
End Namespace
