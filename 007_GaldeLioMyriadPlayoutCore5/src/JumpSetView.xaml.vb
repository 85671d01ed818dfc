Imports GaldeLio.MyriadPlayoutCore5.Media.Jump

''' <summary>
''' A row of jump buttons for the current page of a jump set, with previous and next page buttons.
''' Clicking a jump selects it; each button's menu asks the owner to edit, insert before or delete
''' that jump.
''' </summary>
Partial Public Class JumpSetView
    Inherits UserControl

    ''' <summary>The jump a menu acts on, and the set it belongs to.</summary>
    Public Class JumpEventArgs
        Inherits EventArgs
        Public ReadOnly Property JumpVm As MediaJumpItemViewModel
        Public ReadOnly Property JumpSet As MediaItemJumpSet
        Public Sub New(jumpVm As MediaJumpItemViewModel, jumpSet As MediaItemJumpSet)
            Me.JumpVm = jumpVm
            Me.JumpSet = jumpSet
        End Sub
    End Class

    Public Event JumpSetSelectedEvent(sender As JumpSetView, selectedItem As MediaJumpItemViewModel)
    Public Event EditJumpEvent(sender As Object, e As JumpEventArgs)
    Public Event InsertJumpEvent(sender As Object, e As JumpEventArgs)
    Public Event DeleteJumpEvent(sender As Object, e As JumpEventArgs)

    Public Shared ReadOnly JumpSetProperty As DependencyProperty = DependencyProperty.Register("JumpSet", GetType(MediaItemJumpSet), GetType(JumpSetView), New PropertyMetadata(Nothing, AddressOf OnPageSizeChanged))
    Public Shared ReadOnly MaxItemsPerPageProperty As DependencyProperty = DependencyProperty.Register("MaxItemsPerPage", GetType(Integer), GetType(JumpSetView), New PropertyMetadata(10, AddressOf OnPageSizeChanged))

    ''' <summary>The jump set shown.</summary>
    Public Property JumpSet As MediaItemJumpSet
        Get
            Return CType(GetValue(JumpSetProperty), MediaItemJumpSet)
        End Get
        Set(value As MediaItemJumpSet)
            SetValue(JumpSetProperty, value)
        End Set
    End Property

    ''' <summary>How many jump buttons a page shows; the jump set pages by it.</summary>
    Public Property MaxItemsPerPage As Integer
        Get
            Return CInt(GetValue(MaxItemsPerPageProperty))
        End Get
        Set(value As Integer)
            SetValue(MaxItemsPerPageProperty, value)
        End Set
    End Property

    Private Shared Sub OnPageSizeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim view = CType(d, JumpSetView)
        If view.JumpSet IsNot Nothing Then view.JumpSet.MaxItemsPerPage = view.MaxItemsPerPage
    End Sub

    ''' <summary>The jump of the button (or of its menu) that sent an event.</summary>
    Private Shared Function JumpOf(sender As Object) As MediaJumpItemViewModel
        Return TryCast(TryCast(sender, FrameworkElement)?.DataContext, MediaJumpItemViewModel)
    End Function

    Private Sub JumpButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent JumpSetSelectedEvent(Me, JumpOf(sender))
    End Sub

    Private Sub EditJumpMenuItem_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent EditJumpEvent(Me, New JumpEventArgs(JumpOf(sender), JumpSet))
    End Sub

    Private Sub InsertJumpMenuItem_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent InsertJumpEvent(Me, New JumpEventArgs(JumpOf(sender), JumpSet))
    End Sub

    Private Sub DeleteJumpMenuItem_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent DeleteJumpEvent(Me, New JumpEventArgs(JumpOf(sender), JumpSet))
    End Sub

End Class
