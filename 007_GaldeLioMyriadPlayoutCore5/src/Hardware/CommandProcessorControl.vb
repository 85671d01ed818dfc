' Describes a line assignment that runs a CommandText, with an optional ClearedCommandText as a
' second command. Both strings start empty and raise PropertyChanged when they change. The Xml
' property writes each one as CDATA through XmlFn.ToXElementCData and reads back each element's
' text, keeping the current value for any element that is missing. HasClearAction is always True
' for this type.
Namespace Hardware

	Public Class CommandProcessorControl
		Inherits LineAssignmentBase

		Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
			Get
				Return HardwareManagerBase.LineAssignmentTypeEnum.CommandProcessorControl
			End Get
		End Property

		Private _CommandText As String = ""
		Public Property CommandText As String
			Get
				Return Me._CommandText
			End Get
			Set(value As String)
				' The Is Nothing test stops Equals from being called on a Nothing field. While the
				' field is Nothing, every assignment stores its value and raises a notification.
				If Me._CommandText Is Nothing OrElse Not Me._CommandText.Equals(value) Then
					Me._CommandText = value
					NotifyPropertyChanged("CommandText")
				End If
			End Set
		End Property

		Private _ClearedCommandText As String = ""
		Public Property ClearedCommandText As String
			Get
				Return Me._ClearedCommandText
			End Get
			Set(value As String)
				If Me._ClearedCommandText Is Nothing OrElse Not Me._ClearedCommandText.Equals(value) Then
					Me._ClearedCommandText = value
					NotifyPropertyChanged("ClearedCommandText")
				End If
			End Set
		End Property

		Public Overrides Property Xml As System.Xml.Linq.XElement
			Get
				Dim _XElement = New XElement(XName.Get("commandProcessorControl"))
				_XElement.Add(XmlFn.ToXElementCData(Me.CommandText, XName.Get("commandText")))
				_XElement.Add(XmlFn.ToXElementCData(Me.ClearedCommandText, XName.Get("clearedCommandText")))

				Return _XElement
			End Get
			Set(value As XElement)
				Dim CommandTextElem = (From XML1 In value.Descendants(XName.Get("commandText"))).FirstOrDefault
				If CommandTextElem IsNot Nothing Then
					Me.CommandText = CommandTextElem.Value
				End If

				Dim ClearedCommandTextElem = (From XML2 In value.Descendants(XName.Get("clearedCommandText"))).FirstOrDefault
				If ClearedCommandTextElem IsNot Nothing Then
					Me.ClearedCommandText = ClearedCommandTextElem.Value
				End If
			End Set
		End Property

		Public Overrides Function IsSame(assignment As LineAssignmentBase) As Boolean
			If Not (assignment.AssignmentType = Me.AssignmentType) Then Return False

			' Assume same type
			Dim other = DirectCast(assignment, CommandProcessorControl)
			' String.Equals here is an ordinal, case-sensitive match, so "Play" and "play" count
			' as different assignments.
			If Not other.CommandText.Equals(Me.CommandText) Then Return False
			If Not other.ClearedCommandText.Equals(Me.ClearedCommandText) Then Return False

			other = Nothing
			Return True

		End Function


		''' <summary>
		''' Nothing in this class assigns the field, so every instance reports a clear action.
		''' </summary>
		Private _HasClearAction As Boolean = True
		Public Overrides ReadOnly Property HasClearAction As Boolean
			Get
				Return Me._HasClearAction
			End Get
		End Property

		Public Sub New()

		End Sub
		''' <summary>
		''' Leaves ClearedCommandText empty, so ToString uses the single-command form.
		''' </summary>
		Public Sub New(commandText As String)
			Me.CommandText = commandText
		End Sub
		Public Sub New(commandText As String, clearedCommandText As String)
			Me.CommandText = commandText
			Me.ClearedCommandText = clearedCommandText
		End Sub

		Public Overrides Function ToString() As String
			' VB compares Nothing as an empty string, so both Nothing and "" fall through to the
			' form that shows only CommandText.
			If Me.ClearedCommandText > "" Then
				' Each text is passed through ParseLine before it is quoted, so the summary shows
				' what that call returns rather than the raw text.
				Return String.Format("Execute Command '{0}' / '{1}'", ParseLine(Me.CommandText, 0, vbCr, 0, True, True), ParseLine(Me.ClearedCommandText, 0, vbCr, 0, True, True))
			Else
				Return String.Format("Execute Command '{0}'", ParseLine(Me.CommandText, 0, vbCr, 0, True, True))
			End If
		End Function

		Public Overrides ReadOnly Property IsValid As Boolean
			Get
				' Either text alone is enough. An assignment with only a ClearedCommandText still
				' counts as valid. IsNullOrWhiteSpace also treats Nothing as empty.
				Return Not String.IsNullOrWhiteSpace(Me.CommandText) Or Not String.IsNullOrWhiteSpace(Me.ClearedCommandText)
			End Get
		End Property
	End Class

End Namespace
