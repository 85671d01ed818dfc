' Represents an accessibility assignment for a line that scans the media wall, either
' automatically or under user control, holding an Action and a ScanInterval in seconds. Both
' setters raise PropertyChanged only when the value really changes. The Xml property round-trips
' both values through an accessibilityControl element; on read, a missing scanInterval or one that
' is not positive leaves the current value in place. IsSame, HasClearAction, ToString and IsValid
' all work from these two values.
Namespace Hardware

	Public Class AccessibilityControl
		Inherits LineAssignmentBase

		Enum ActionEnum
			MediawallAutoScan = 1
			MediawallUserScan = 2
			MediawallUserScanScan = 3
			MediawallUserScanPlay = 4
			MediawallUserScanStepForward = 5
			MediawallUserScanStepBack = 6
		End Enum

		Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
			Get
				Return HardwareManagerBase.LineAssignmentTypeEnum.AccessibilityControl
			End Get
		End Property

		''' <summary>
		''' Default interval used until the constructor or the Xml setter supplies a positive value.
		''' </summary>
		Private _ScanInterval As Single = 0.5
		Public Property ScanInterval As Single
			Get
				Return Me._ScanInterval
			End Get
			Set(value As Single)
				If Not _ScanInterval.Equals(value) Then
					Me._ScanInterval = value

					NotifyPropertyChanged("ScanInterval")
				End If
			End Set
		End Property

		Private _Action As ActionEnum = ActionEnum.MediawallAutoScan
		Public Property Action As ActionEnum
			Get
				Return Me._Action
			End Get
			Set(value As ActionEnum)
				If Not _Action.Equals(value) Then
					Me._Action = value

					NotifyPropertyChanged("Action")
				End If
			End Set
		End Property

		Public Overrides Property Xml As System.Xml.Linq.XElement
			Get
				Dim _XElement = New XElement(XName.Get("accessibilityControl"))
				_XElement.Add(New XElement(XName.Get("action"), Action))
				_XElement.Add(New XElement(XName.Get("scanInterval"), ScanInterval))

				Return _XElement
			End Get
			Set(value As XElement)
				Dim Elem = (From XML1 In value.Descendants(XName.Get("action"))).FirstOrDefault
				If Elem IsNot Nothing Then
					' Action is passed ByRef, so VB copies it back after the call and the setter
					' runs. The parse ignores case and accepts the names the getter writes. Text
					' that fails to parse sets Action to 0, which IsValid rejects because no
					' member has that value.
					Dim S As String = Elem.Value : Dim B As Boolean = True : System.Enum.TryParse(S, B, Me.Action)
				End If

				Dim IntervalElem = (From XML2 In value.Descendants(XName.Get("scanInterval"))).FirstOrDefault
				' CSng reads the element text, and text that is not a number throws instead of
				' being skipped. A value of zero or less keeps the current interval, so 0.5 stays
				' when the stored value is 0.
				If IntervalElem IsNot Nothing AndAlso CSng(IntervalElem) > 0 Then
					Me.ScanInterval = CSng(IntervalElem)
				End If
			End Set
		End Property

		Public Overrides Function IsSame(assignment As LineAssignmentBase) As Boolean
			If Not (assignment.AssignmentType = Me.AssignmentType) Then Return False

			' Assume same type
			Dim Other = DirectCast(assignment, AccessibilityControl)
			' Single.Equals is an exact match, so 0.5 and 0.50001 are treated as different
			' assignments.
			Return (Other.Action = Me.Action And Other.ScanInterval.Equals(Me.ScanInterval))
		End Function


		Public Overrides ReadOnly Property HasClearAction As Boolean
			Get
				Return (Me.Action = ActionEnum.MediawallUserScan Or Me.Action = ActionEnum.MediawallUserScanScan)
			End Get
		End Property

		Public Sub New()

		End Sub
		''' <summary>
		''' This goes through the property setters and, unlike the Xml setter, does not reject an
		''' interval of zero or less.
		''' </summary>
		Public Sub New(action As ActionEnum, scanInterval As Single)
			Me.Action = action
			Me.ScanInterval = scanInterval
		End Sub

		Public Overrides Function ToString() As String
			Select Case Me.Action
				Case ActionEnum.MediawallUserScanPlay
					' With MediawallUserScanPlay and 0.5 this ends with "every 0.5 seconds then
					' play the item".
					Return String.Format("{0} every {1} seconds then play the item", EnumFunctions.EnumDescription(Me.Action), Me.ScanInterval)
				Case Else
					Return String.Format("{0} every {1} seconds", EnumFunctions.EnumDescription(Me.Action), Me.ScanInterval)
			End Select

		End Function

		Public Overrides ReadOnly Property IsValid As Boolean
			Get
				' Catches numeric text such as "9" that parses but names no member.
				Return System.Enum.IsDefined(GetType(ActionEnum), Me.Action)
			End Get
		End Property

	End Class

End Namespace
