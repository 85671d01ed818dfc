' Describes a line assignment that opens a numbered layout, stored as LayoutIndex with a default
' of 1. Xml round-trips the index through a layoutControl element. IsSame matches on the index
' alone, and IsValid requires it to be positive.
Namespace Hardware

	Public Class LayoutControl
		Inherits LineAssignmentBase

		Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
			Get
				Return HardwareManagerBase.LineAssignmentTypeEnum.LayoutControl
			End Get
		End Property


		Private _LayoutIndex As Integer = 1
		Public Property LayoutIndex As Integer
			Get
				Return Me._LayoutIndex
			End Get
			Set(value As Integer)
				If Not _LayoutIndex.Equals(value) Then
					Me._LayoutIndex = value

					NotifyPropertyChanged("LayoutIndex")
				End If
			End Set
		End Property

		Public Overrides Property Xml As System.Xml.Linq.XElement
			Get
				Dim _XElement = New XElement(XName.Get("layoutControl"))
				_XElement.Add(New XElement(XName.Get("layoutIndex"), Me.LayoutIndex))
				Return _XElement
			End Get
			Set(value As XElement)
				Dim Elem = (From XML1 In value.Descendants(XName.Get("layoutIndex"))).FirstOrDefault
				' Text that is not a number makes CInt throw. Parsed values of zero or less leave
				' LayoutIndex unchanged, so "-2" keeps the earlier value.
				If Elem IsNot Nothing AndAlso CInt(Elem.Value) > 0 Then
					Me.LayoutIndex = CInt(Elem.Value)
				End If
			End Set
		End Property

		Public Overrides Function IsSame(assignment As LineAssignmentBase) As Boolean
			If Not (assignment.AssignmentType = Me.AssignmentType) Then Return False

			' Assume same type
			Dim Other = DirectCast(assignment, LayoutControl)
			Return Other.LayoutIndex = Me.LayoutIndex
		End Function

		Public Overrides Function ToString() As String
			Return String.Format("Open layout {0}", Me.LayoutIndex)
		End Function

		Public Overrides ReadOnly Property IsValid As Boolean
			Get
				' The setter itself accepts any integer, so 0 set in code is caught only here.
				Return Me.LayoutIndex > 0
			End Get
		End Property

	End Class

End Namespace
