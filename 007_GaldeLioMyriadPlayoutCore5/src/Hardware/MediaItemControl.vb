' Describes a line assignment that applies an Action, such as play, cue or preview, to the media
' item identified by MediaId. Both setters notify only on real change. Xml round-trips both
' through a mediaItemControl element, keeping current values for missing entries or an id that is
' not positive. IsValid needs a defined action and a positive id. Only PreviewMode reports a clear
' action.
Namespace Hardware

	Public Class MediaItemControl
		Inherits LineAssignmentBase

		Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
			Get
				Return HardwareManagerBase.LineAssignmentTypeEnum.MediaItemControl
			End Get
		End Property

		Enum ActionEnum
			Play = 0
			PlayPause = 1
			Pause = 16
			Cue = 32
			Close = 48

			Forward = 65
			Rewind = 66

			PreviewMode = 240
		End Enum

		''' <summary>
		''' Defaults to 0, so a new instance fails IsValid until an id is given.
		''' </summary>
		Private _MediaId As Integer
		Public Property MediaId As Integer
			Get
				Return Me._MediaId
			End Get
			Set(value As Integer)
				If Not _MediaId.Equals(value) Then
					Me._MediaId = value

					NotifyPropertyChanged("MediaId")
				End If
			End Set
		End Property

		Private _Action As ActionEnum = ActionEnum.Play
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
				Dim _XElement = New XElement(XName.Get("mediaItemControl"))
				_XElement.Add(New XElement(XName.Get("action"), Action))
				_XElement.Add(New XElement(XName.Get("mediaId"), MediaId))
				Return _XElement
			End Get
			Set(value As XElement)
				Dim Elem = (From XML1 In value.Descendants(XName.Get("action"))).FirstOrDefault
				If Elem IsNot Nothing Then
					' If parsing fails, the ByRef copy-back sets Action to 0, which is Play.
					' Unknown action text therefore becomes Play and still passes IsValid.
					Dim S As String = Elem.Value : Dim B As Boolean = True : System.Enum.TryParse(S, B, Me.Action)
				End If

				Dim IdElem = (From XML2 In value.Descendants(XName.Get("mediaId"))).FirstOrDefault
				' CInt throws on text that is not a number. An id of zero or less keeps the
				' current MediaId.
				If IdElem IsNot Nothing AndAlso CInt(IdElem.Value) > 0 Then
					Me.MediaId = CInt(IdElem.Value)
				End If
			End Set
		End Property

		Public Overrides Function IsSame(assignment As LineAssignmentBase) As Boolean
			If Not (assignment.AssignmentType = Me.AssignmentType) Then Return False

			' Assume same type
			Dim Other = DirectCast(assignment, MediaItemControl)
			' Both fields must match: Play on item 7 and Cue on item 7 are different assignments.
			Return (Other.MediaId = Me.MediaId And Other.Action = Me.Action)
		End Function

		Public Sub New()

		End Sub
		Public Sub New(action As ActionEnum, mediaId As Integer)
			Me.Action = action
			Me.MediaId = mediaId
		End Sub

		Public Overrides Function ToString() As String
			Return String.Format("{0} Media item {1} on the MediaWall ", EnumFunctions.EnumDescription(Me.Action), Me.MediaId)
		End Function

		Public Overrides ReadOnly Property IsValid As Boolean
			Get
				' Play with MediaId 0 fails here even though the action is defined.
				Return System.Enum.IsDefined(GetType(ActionEnum), Me.Action) AndAlso Me.MediaId > 0
			End Get
		End Property


		Public Overrides ReadOnly Property HasClearAction As Boolean
			Get
				' Only PreviewMode has a clear action; every other action reports none.
				Select Case Me.Action
					Case ActionEnum.PreviewMode
						Return True
					Case Else
						Return False
				End Select
			End Get
		End Property

	End Class

End Namespace
