' Holds the per-item-type settings for a Myriad item: whether it can be auto-trimmed, its current
' and default back and text colours, and whether it is sent to OCP when current or next. The
' three-value constructor derives the auto-trim flags from the type, starts each colour at its
' default and turns OCP sending off. The six-value constructor runs it first, then sets the OCP
' flags together with their read-only defaults, which stay fixed while the current values can
' change.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Public Class MyriadItemTypeDetailsClass
	Public Property ItemType As MyriadItemTypes
	Public ReadOnly Property ItemTypeDescription As String
		Get
			' Worked out on each read from the current ItemType, so it follows any later change to
			' ItemType.
			Return MediaEngCoreShared.GetItemTypeName(ItemType, ItemDescriptionTypeEnum.Full)
		End Get
	End Property
	Public Property CanSendToOcp As Boolean
	Public Property OcpSendIfCurrent As Boolean
	''' <summary>
	''' Set only through its backing field in the six-value constructor; otherwise it stays False.
	''' </summary>
	Public ReadOnly Property OcpSendIfCurrentDefault As Boolean
	Public Property OcpSendIfNext As Boolean
	Public ReadOnly Property OcpSendIfNextDefault As Boolean

	Public Property IsAutoTrimCapable As Boolean
	Public Property AutoTrimmable As Boolean

	Private _BackColor As System.Windows.Media.Color

	Public Property BackColor As System.Windows.Media.Color
		Get
			Return _BackColor
		End Get
		Set(value As System.Windows.Media.Color)
			If _BackColor.Equals(value) Then
				'do nothing
			Else
				_BackColor = value
			End If
		End Set
	End Property

	Private _DefaultBackColor As System.Windows.Media.Color
	Public Property DefaultBackColor As System.Windows.Media.Color
		Get
			Return _DefaultBackColor
		End Get
		Set(value As System.Windows.Media.Color)
			If _DefaultBackColor.Equals(value) Then
				'do nothing
			Else
				_DefaultBackColor = value
			End If
		End Set
	End Property

	Private _TextColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black

	Public Property TextColor As System.Windows.Media.Color
		Get
			Return _TextColor
		End Get
		Set(value As System.Windows.Media.Color)

			If _TextColor.Equals(value) Then
				'Do nothing'
			Else
				_TextColor = value
			End If
		End Set
	End Property

	Private _DefaultTextColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black

	Public Property DefaultTextColor As System.Windows.Media.Color
		Get
			Return _DefaultTextColor
		End Get
		Set(value As System.Windows.Media.Color)
			If _DefaultTextColor.Equals(value) Then
				'Do nothing'
			Else
				_DefaultTextColor = value
			End If
		End Set
	End Property

	''' <summary>
	''' Leaves ItemType at the enum's default value, both text colours Black and every flag False.
	''' </summary>
	Public Sub New()

	End Sub

	Public Sub New(itemType As MyriadItemTypes, defaultColor As System.Windows.Media.Color, defaultTextColor As System.Windows.Media.Color)
		Me.ItemType = itemType

		Select Case itemType
			' Cart gives IsAutoTrimCapable True but AutoTrimmable False, AutoTrim gives both True,
			' and any other type gives both False.
			Case MyriadItemTypes.Cart, MyriadItemTypes.AutoTrim
				IsAutoTrimCapable = True
				AutoTrimmable = (itemType = MyriadItemTypes.AutoTrim)
			Case Else
				IsAutoTrimCapable = False
				AutoTrimmable = False
		End Select

		DefaultBackColor = defaultColor
		BackColor = defaultColor

		Me.DefaultTextColor = defaultTextColor
		TextColor = defaultTextColor

		CanSendToOcp = False
		OcpSendIfCurrent = False
		OcpSendIfNext = False
	End Sub


	Public Sub New(itemType As MyriadItemTypes, canSendToOcp As Boolean, ocpCurrentItem As Boolean, ocpNextItem As Boolean, defaultColor As System.Windows.Media.Color, defaultTextColor As System.Windows.Media.Color)
		' Runs the three-value constructor first, so the OCP values set here replace the False
		' values it assigned.
		Me.New(itemType, defaultColor, defaultTextColor)
		Me.CanSendToOcp = canSendToOcp
		_OcpSendIfCurrentDefault = ocpCurrentItem
		OcpSendIfCurrent = ocpCurrentItem
		_OcpSendIfNextDefault = ocpNextItem
		OcpSendIfNext = ocpNextItem
	End Sub

End Class
