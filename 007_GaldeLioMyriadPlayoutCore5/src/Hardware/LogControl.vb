' Describes a line assignment that triggers a log action, Home or SoftDelete, with Home as the
' default. Xml writes the action name into a logControl element and parses it back, ignoring case.
' IsSame compares the action, and IsValid requires a defined member.
Namespace Hardware

	Public Class LogControl
		Inherits LineAssignmentBase

		Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
			Get
				Return HardwareManagerBase.LineAssignmentTypeEnum.LogControl
			End Get
		End Property

		Enum ActionEnum
			Home = 3
			SoftDelete = 8
		End Enum

		''' <summary>
		''' This is an auto-property, so unlike the other controls it raises no PropertyChanged when
		''' changed.
		''' </summary>
		Public Property Action As ActionEnum = ActionEnum.Home

		Public Overrides Property Xml As System.Xml.Linq.XElement
			Get
				Dim _XElement = New XElement(XName.Get("logControl"))
				_XElement.Add(New XElement(XName.Get("action"), Action))
				Return _XElement
			End Get
			Set(value As XElement)
				Dim Elem = (From XML1 In value.Descendants(XName.Get("action"))).FirstOrDefault
				If Elem IsNot Nothing Then
					' Action is passed ByRef and copied back. Text that fails to parse sets it to
					' 0, which is neither 3 nor 8, so IsValid turns False.
					Dim S As String = Elem.Value : Dim B As Boolean = True : System.Enum.TryParse(S, B, Me.Action)
				End If
			End Set
		End Property

		Public Overrides Function IsSame(assignment As LineAssignmentBase) As Boolean
			If Not (assignment.AssignmentType = Me.AssignmentType) Then Return False

			' Assume same type
			Dim Other = DirectCast(assignment, LogControl)
			Return Other.Action = Me.Action
		End Function

		Public Sub New()

		End Sub
		Public Sub New(action As ActionEnum)
			Me.Action = action
		End Sub

		Public Overrides Function ToString() As String
			Return String.Format("{0}", EnumFunctions.EnumDescription(Me.Action))
		End Function

		Public Overrides ReadOnly Property IsValid As Boolean
			Get
				' Numeric text such as "5" parses without error but fails here.
				Return System.Enum.IsDefined(GetType(ActionEnum), Me.Action)
			End Get
		End Property

	End Class

End Namespace
