' Code-behind for a WPF control that draws one row of a log list. It declares dependency
' properties for display options, which its markup can bind to. Clicks on its three inner buttons
' are re-raised as this control's own events so a parent list can handle them per row. Three
' colour flags share one change callback that copies each new value into the bound view model.
' That copy only happens while ViewModel is set, so assign ViewModel before changing the colour
' flags.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports GaldeLio.Common5

Public Class LogItemView
	Implements System.ComponentModel.INotifyPropertyChanged

#Region " INofityPropertyChanged "

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Builds the event args from the name passed in and raises PropertyChanged with this control
	''' as sender. A wrong name raises no error here.
	''' </summary>
	Private Sub NotifyPropertyChanged(ByVal propName As String)
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
	End Sub

#End Region

#Region " Properites "
	Public Property ViewModel As QaeLogItemViewModel
		Get
			' GetValue returns Object and is converted to the view model type on return. The
			' default is Nothing, so callers must allow for a row that has no view model yet.
			Return Me.GetValue(LogItemView.ViewModelProperty)
		End Get
		Set(value As QaeLogItemViewModel)
			Me.SetValue(LogItemView.ViewModelProperty, value)
		End Set
	End Property
	''' <summary>
	''' Registered without a change callback. Replacing the view model does not copy the current
	''' UseItemTypeColors, UseCustomColors or UseCategoryColors values into the new one.
	''' </summary>
	Public Shared ReadOnly ViewModelProperty As DependencyProperty = _
	   DependencyProperty.Register("ViewModel", GetType(QaeLogItemViewModel), GetType(LogItemView), New PropertyMetadata(Nothing))


#End Region

	''' <summary>
	''' Raised from ChainType_Click with this row as sender instead of the inner button. The
	''' original RoutedEventArgs is passed through unchanged.
	''' </summary>
	Public Event ChainTypeClickEvent(sender As Object, e As RoutedEventArgs)

	''' <summary>
	''' Re-raising with Me as sender lets one handler tell which row was clicked without walking the
	''' visual tree from the button.
	''' </summary>
	Private Sub ChainType_Click(sender As Object, e As RoutedEventArgs) Handles ChainTypeButton.Click
		RaiseEvent ChainTypeClickEvent(Me, e)
	End Sub

	''' <summary>
	''' Like ChainTypeClickEvent, the sender is this row rather than ItemTypeButton.
	''' </summary>
	Public Event ItemTypeClick(sender As Object, e As RoutedEventArgs)

	Private Sub ItemTypeButton_Click(sender As Object, e As RoutedEventArgs) Handles ItemTypeButton.Click
		RaiseEvent ItemTypeClick(Me, e)
	End Sub

	Public Event FillThisHourClicked(sender As Object, e As RoutedEventArgs)

	Private Sub FillThisHourLink_Click(sender As Object, e As RoutedEventArgs) Handles FillThisHourLink.Click
		' The sender becomes this row.
		RaiseEvent FillThisHourClicked(Me, e)
	End Sub


#Region " Properties "

#Region " ShowFillThisHour "

	Public Property ShowFillThisHour As Boolean
		Get
			' The stored Object is converted to Boolean, so whatever value the property holds must
			' convert to a Boolean.
			Return CType(Me.GetValue(LogItemView.ShowFillThisHourProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.ShowFillThisHourProperty, value)
		End Set
	End Property
	Public Shared ReadOnly ShowFillThisHourProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowFillThisHour", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(Nothing))


#End Region

#Region " TouchEnabled "
	''' <summary>
	''' Worked out again on every read and not backed by a dependency property, so no change is
	''' announced. With zero tablet devices it is False; with one or more it is True. A binding
	''' keeps whatever value it read last.
	''' </summary>
	Public ReadOnly Property TouchEnabled As Boolean
		Get
			Return System.Windows.Input.Tablet.TabletDevices.Count > 0
		End Get
	End Property
#End Region

#Region " DoubleHeight "
	''' <summary>
	''' Has no change callback: setting it runs no code in this class, and its effect depends only
	''' on what binds to it. The same holds for the other plain Boolean display flags below.
	''' </summary>
	Public Property DoubleHeight As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.DoubleHeightProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.DoubleHeightProperty, value)
		End Set
	End Property
	Public Shared ReadOnly DoubleHeightProperty As DependencyProperty = _
	   DependencyProperty.Register("DoubleHeight", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))
#End Region

#Region " SplitLogMode "
	Public Property SplitLogMode As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.SplitLogModeProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.SplitLogModeProperty, value)
		End Set
	End Property
	Public Shared ReadOnly SplitLogModeProperty As DependencyProperty = _
	   DependencyProperty.Register("SplitLogMode", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))


#End Region

#Region " ShowSubTitleOnSecondLine "
	Public Property ShowSubTitleOnSecondLine As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.ShowSubTitleOnSecondLineProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.ShowSubTitleOnSecondLineProperty, value)
		End Set
	End Property
	Public Shared ReadOnly ShowSubTitleOnSecondLineProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowSubTitleOnSecondLine", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))


#End Region

#Region " ShowLargeFonts "
	Public Property ShowLargeFonts As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.ShowLargeFontsProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.ShowLargeFontsProperty, value)
		End Set
	End Property
	Public Shared ReadOnly ShowLargeFontsProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowLargeFonts", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))


#End Region

#Region " UseItemTypeColors "
	''' <summary>
	''' Defaults to True, while UseCustomColors and UseCategoryColors default to False.
	''' </summary>
	Public Property UseItemTypeColors As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.UseItemTypeColorsProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.UseItemTypeColorsProperty, value)
		End Set
	End Property
	''' <summary>
	''' WPF does not invoke the change callback for the registered default. A row that keeps the
	''' default True never pushes it into the view model, so the view model needs its own starting
	''' value.
	''' </summary>
	Public Shared ReadOnly UseItemTypeColorsProperty As DependencyProperty = _
	   DependencyProperty.Register("UseItemTypeColors", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(True, AddressOf UseColorsPropertyChanged))

#End Region

#Region " UseCustomColors "
	Public Property UseCustomColors As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.UseCustomColorsProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.UseCustomColorsProperty, value)
		End Set
	End Property
	Public Shared ReadOnly UseCustomColorsProperty As DependencyProperty = _
	   DependencyProperty.Register("UseCustomColors", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False, AddressOf UseColorsPropertyChanged))


#End Region

#Region " UseCategoryColors "
	Public Property UseCategoryColors As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.UseCategoryColorsProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.UseCategoryColorsProperty, value)
		End Set
	End Property
	Public Shared ReadOnly UseCategoryColorsProperty As DependencyProperty = _
	   DependencyProperty.Register("UseCategoryColors", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False, AddressOf UseColorsPropertyChanged))


	''' <summary>
	''' Shared by the three colour properties and run by WPF only when the effective value actually
	''' changes. The code finds which property changed by comparing e.Property by reference, then
	''' writes the new value to the matching view model property. Example: UseCustomColors goes from
	''' False to True on a row with a view model, so ViewModel.UseCustomColors becomes True. If the
	''' same change happens while ViewModel is Nothing, the control still stores True, but the view
	''' model is never told.
	''' </summary>
	Private Shared Sub UseColorsPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
		' TryCast yields Nothing for any other sender type, and the outer If then skips all the
		' work.
		Dim item = TryCast(sender, LogItemView)
		If ((item IsNot Nothing)) Then
			If (item.ViewModel IsNot Nothing) Then
				' Only these three properties are registered with this callback. Any other
				' property would match no branch and change nothing.
				If (e.Property Is LogItemView.UseItemTypeColorsProperty) Then
					item.ViewModel.UseItemTypeColors() = CType(e.NewValue, Boolean)

				ElseIf (e.Property Is LogItemView.UseCustomColorsProperty) Then
					item.ViewModel.UseCustomColors() = CType(e.NewValue, Boolean)

				ElseIf (e.Property Is LogItemView.UseCategoryColorsProperty) Then
					item.ViewModel.UseCategoryColors() = CType(e.NewValue, Boolean)
				End If

			Else
				' No view model to update. The new value stays on the dependency property only,
				' and assigning ViewModel later does not replay it.
				Return
			End If

		End If
	End Sub


#End Region

#Region " UseFlatterAppearance "
	Public Property UseFlatterAppearance As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.UseFlatterAppearanceProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.UseFlatterAppearanceProperty, value)
		End Set
	End Property
	''' <summary>
	''' Defaults to True and has no change callback.
	''' </summary>
	Public Shared ReadOnly UseFlatterAppearanceProperty As DependencyProperty = _
	   DependencyProperty.Register("UseFlatterAppearance", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(True))


#End Region

#Region " ShowParentSectionHourMode "
	Public Property ShowParentSectionHourMode As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.ShowParentSectionHourModeProperty), Boolean)
		End Get
		Set(value As Boolean)
			' The equality check skips SetValue when the value is unchanged. It only guards this
			' CLR wrapper; bindings, styles and XAML call SetValue directly and bypass it.
			If (ShowParentSectionHourMode.Equals(value) = False) Then
				Me.SetValue(LogItemView.ShowParentSectionHourModeProperty, value)
			End If
		End Set
	End Property
	''' <summary>
	''' Defaults to True.
	''' </summary>
	Public Shared ReadOnly ShowParentSectionHourModeProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowParentSectionHourMode", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(True))


#End Region

#Region " CurrencySymbol "
	Public Property CurrencySymbol As CurrencyEnum
		Get
			Return CType(Me.GetValue(LogItemView.CurrencySymbolProperty), CurrencyEnum)
		End Get
		Set(value As CurrencyEnum)
			' Same guard as ShowParentSectionHourMode: an equal enum value is not written again
			' when set through this wrapper.
			If (CurrencySymbol.Equals(value) = False) Then
				Me.SetValue(LogItemView.CurrencySymbolProperty, value)
			End If
		End Set
	End Property
	''' <summary>
	''' Defaults to CurrencyEnum.None until a caller sets it.
	''' </summary>
	Public Shared ReadOnly CurrencySymbolProperty As DependencyProperty = _
	   DependencyProperty.Register("CurrencySymbol", GetType(CurrencyEnum), GetType(LogItemView), New PropertyMetadata(CurrencyEnum.None))


#End Region

#Region " ShowCategory "
	Public Property ShowCategory As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.ShowCategoryProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.ShowCategoryProperty, value)
		End Set
	End Property
	Public Shared ReadOnly ShowCategoryProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowCategory", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))


#End Region

#Region " ShowType "
	Public Property ShowType As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.ShowTypeProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.ShowTypeProperty, value)
		End Set
	End Property
	Public Shared ReadOnly ShowTypeProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowType", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))


#End Region

#Region " ShowGender "
	Public Property ShowGender As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.ShowGenderProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.ShowGenderProperty, value)
		End Set
	End Property
	Public Shared ReadOnly ShowGenderProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowGender", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))


#End Region

#Region " ShowEra "
	Public Property ShowEra As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.ShowEraProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.ShowEraProperty, value)
		End Set
	End Property
	Public Shared ReadOnly ShowEraProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowEra", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))


#End Region

#Region " ShowMediaId "
	Public Property ShowMediaId As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.ShowMediaIdProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.ShowMediaIdProperty, value)
		End Set
	End Property
	Public Shared ReadOnly ShowMediaIdProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowMediaId", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))


#End Region

#Region " ShowHook "
	Public Property ShowHook As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.ShowHookProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.ShowHookProperty, value)
		End Set
	End Property
	Public Shared ReadOnly ShowHookProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowHook", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))


#End Region

#Region " ShowIsDroppable "
	Public Property ShowIsDroppable As Boolean
		Get
			Return CType(Me.GetValue(LogItemView.ShowIsDroppableProperty), Boolean)
		End Get
		Set(value As Boolean)
			Me.SetValue(LogItemView.ShowIsDroppableProperty, value)
		End Set
	End Property
	Public Shared ReadOnly ShowIsDroppableProperty As DependencyProperty = _
	   DependencyProperty.Register("ShowIsDroppable", GetType(Boolean), GetType(LogItemView), New PropertyMetadata(False))


#End Region

#Region " IsSelected "
	''' <summary>
	''' Holds a LogItemSelectedEnum rather than a Boolean, so a row can carry more than plain on or
	''' off. The default is LogItemSelectedEnum.None.
	''' </summary>
	Public Property IsSelected As LogItemSelectedEnum
		Get
			Return CType(Me.GetValue(LogItemView.IsSelectedProperty), LogItemSelectedEnum)
		End Get
		Set(value As LogItemSelectedEnum)
			Me.SetValue(LogItemView.IsSelectedProperty, value)
		End Set
	End Property
	Public Shared ReadOnly IsSelectedProperty As DependencyProperty = _
	   DependencyProperty.Register("IsSelected", GetType(LogItemSelectedEnum), GetType(LogItemView), New PropertyMetadata(LogItemSelectedEnum.None))


#End Region

#End Region

End Class
