' Describes a line assignment that plays a numbered favourite, stored as FavouriteIndex. The index
' starts at 1, and only positive values count as valid. Xml writes the index into a
' favouriteControl element and reads it back. IsSame compares only the index.
Namespace Hardware

	Public Class FavouriteControl
		Inherits LineAssignmentBase

		Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
			Get
				Return HardwareManagerBase.LineAssignmentTypeEnum.FavouriteControl
			End Get
		End Property

		''' <summary>
		''' Starts at 1 so a new instance passes IsValid straight away.
		''' </summary>
		Private _FavouriteIndex As Integer = 1
		Public Property FavouriteIndex As Integer
			Get
				Return Me._FavouriteIndex
			End Get
			Set(value As Integer)
				If Not _FavouriteIndex.Equals(value) Then
					Me._FavouriteIndex = value

					NotifyPropertyChanged("FavouriteIndex")
				End If
			End Set
		End Property

		Public Overrides Property Xml As System.Xml.Linq.XElement
			Get
				Dim _XElement = New XElement(XName.Get("favouriteControl"))
				_XElement.Add(New XElement(XName.Get("favouriteIndex"), Me.FavouriteIndex))
				Return _XElement
			End Get
			Set(value As XElement)
				Dim Elem = (From XML1 In value.Descendants(XName.Get("favouriteIndex"))).FirstOrDefault
				' CInt throws on text that is not a number. A value of zero or less is ignored, so
				' reading "0" keeps the earlier index, 1 by default.
				If Elem IsNot Nothing AndAlso CInt(Elem.Value) > 0 Then
					Me.FavouriteIndex = CInt(Elem.Value)
				End If
			End Set
		End Property

		Public Overrides Function IsSame(assignment As LineAssignmentBase) As Boolean
			If Not (assignment.AssignmentType = Me.AssignmentType) Then Return False

			' Assume same type
			Dim Other = DirectCast(assignment, FavouriteControl)
			Return Other.FavouriteIndex = Me.FavouriteIndex
		End Function

		Public Overrides Function ToString() As String
			Return String.Format("Play Favourite {0}", Me.FavouriteIndex)
		End Function

		Public Overrides ReadOnly Property IsValid As Boolean
			Get
				' The property setter allows 0 or negatives; this is where they are rejected.
				Return Me.FavouriteIndex > 0
			End Get
		End Property

	End Class

End Namespace
