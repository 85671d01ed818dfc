' Defines the contract every hardware line assignment follows: a type tag, equality through
' IsSame, XML round-tripping, a display string and a validity check. It also provides change
' notification, which subclasses raise from their setters.
Imports System.ComponentModel

Namespace Hardware

	Public MustInherit Class LineAssignmentBase
		Implements INotifyPropertyChanged

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
		Protected Friend Sub NotifyPropertyChanged(propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		MustOverride ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
		MustOverride Function IsSame(assignment As LineAssignmentBase) As Boolean

		' Add ToXml as an XElement
		MustOverride Property Xml As XElement


		''' <summary>
		''' Subclasses override this to report a clear action; here the default is none.
		''' </summary>
		Public Overridable ReadOnly Property HasClearAction As Boolean
			Get
				Return False
			End Get
		End Property

		Public MustOverride Overrides Function ToString() As String

		MustOverride ReadOnly Property IsValid As Boolean
	End Class

End Namespace
