Imports System.Windows.Media
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Interop

Namespace Common5
''' <summary>
''' WPF helpers shared by every part's windows: placing windows, walking the visual tree,
''' converting OLE colours and refreshing commands.
''' </summary>
Public Module HelperWpf

    ''' <summary>Places window centred over element (or over its window) when it opens.</summary>
    Public Sub CenterOverElement(window As Window, element As FrameworkElement)
        If window Is Nothing OrElse element Is Nothing OrElse PresentationSource.FromVisual(element) Is Nothing Then Return
        Dim topLeft = element.PointToScreen(New Point(0, 0))
        Dim bottomRight = element.PointToScreen(New Point(element.ActualWidth, element.ActualHeight))
        Dim fromDevice = PresentationSource.FromVisual(element).CompositionTarget.TransformFromDevice
        topLeft = fromDevice.Transform(topLeft)
        bottomRight = fromDevice.Transform(bottomRight)
        Dim place = Sub()
                        window.Left = (topLeft.X + bottomRight.X - window.ActualWidth) / 2
                        window.Top = (topLeft.Y + bottomRight.Y - window.ActualHeight) / 2
                    End Sub
        window.WindowStartupLocation = WindowStartupLocation.Manual
        If window.IsLoaded Then place() Else AddHandler window.Loaded, Sub() place()
    End Sub

    ''' <summary>
    ''' Centres a window over an element once the window has its size, while the centerer is in
    ''' use: Using New WindowCenterer(window, element) … ShowDialog.
    ''' </summary>
    Public Class WindowCenterer
        Implements IDisposable

        Private ReadOnly _Window As Window
        Private ReadOnly _Element As FrameworkElement

        Public Sub New(window As Window, centerOverElement As FrameworkElement)
            _Window = window
            _Element = centerOverElement
            If _Element Is Nothing Then Return
            _Window.Owner = Window.GetWindow(_Element)
            AddHandler _Window.Loaded, AddressOf Window_Loaded
        End Sub

        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            CenterOverElement(_Window, _Element)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RemoveHandler _Window.Loaded, AddressOf Window_Loaded
        End Sub
    End Class

    ''' <summary>A message box kept above every other window.</summary>
    Public Class TopMostMessageBox
        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButton, image As MessageBoxImage) As MessageBoxResult
            Dim owner As New Window With {.Topmost = True, .ShowInTaskbar = False, .WindowStyle = WindowStyle.None,
                                          .Width = 0, .Height = 0, .Left = -10000, .Top = -10000, .ShowActivated = False}
            Try
                owner.Show()
                Return MessageBox.Show(owner, text, caption, buttons, image)
            Finally
                owner.Close()
            End Try
        End Function
    End Class

    ''' <summary>A colour from an OLE colour value (&amp;HBBGGRR).</summary>
    Public Function GetFromOaColor(oaColor As Integer) As Color
        Return Color.FromRgb(CByte(oaColor And &HFF), CByte((oaColor >> 8) And &HFF), CByte((oaColor >> 16) And &HFF))
    End Function

    Public Sub SetToOaColor(ByRef color As Color, oaColor As Integer)
        color = GetFromOaColor(oaColor)
    End Sub

    ''' <summary>The OLE colour value (&amp;HBBGGRR, as VB's RGB gives) of a colour.</summary>
    Public Function ToRgb(color As Color) As Integer
        Return color.R Or (CInt(color.G) << 8) Or (CInt(color.B) << 16)
    End Function

    ''' <summary>Asks every DelegateCommand property of source to raise CanExecuteChanged.</summary>
    Public Sub RaiseAllDelegateCommandCanExecutes(source As Object)
        If source Is Nothing Then Return
        For Each prop In source.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            If prop.GetIndexParameters().Length = 0 AndAlso GetType(Prism.Commands.DelegateCommandBase).IsAssignableFrom(prop.PropertyType) Then
                TryCast(prop.GetValue(source), Prism.Commands.DelegateCommandBase)?.RaiseCanExecuteChanged()
            End If
        Next
    End Sub

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
    End Function

    ''' <summary>Removes the system menu with its minimise, maximise and close boxes from a window's title bar.</summary>
    Public Sub RemoveWindowControlBoxes(window As Window)
        Const WS_SYSMENU As Integer = &H80000
        ClearWindowStyle(window, WS_SYSMENU)
    End Sub

    ''' <summary>Clears style bits of a window, now when it has a handle, else once it gets one.</summary>
    Private Sub ClearWindowStyle(window As Window, styleBits As Integer)
        Const GWL_STYLE As Integer = -16
        Dim apply = Sub()
                        Dim handle = New WindowInteropHelper(window).Handle
                        SetWindowLong(handle, GWL_STYLE, GetWindowLong(handle, GWL_STYLE) And Not styleBits)
                    End Sub
        If New WindowInteropHelper(window).Handle <> IntPtr.Zero Then apply() Else AddHandler window.SourceInitialized, Sub() apply()
    End Sub

    ''' <summary>The nearest ancestor of child of type T in the visual tree, or Nothing.</summary>
    Public Function FindParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim parent = If(TypeOf child Is Visual, VisualTreeHelper.GetParent(child), LogicalTreeHelper.GetParent(child))
        While parent IsNot Nothing AndAlso Not TypeOf parent Is T
            parent = VisualTreeHelper.GetParent(parent)
        End While
        Return DirectCast(parent, T)
    End Function

    ''' <summary>The first descendant of parent of type T in the visual tree, or Nothing.</summary>
    Public Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        Return FindVisualChildren(Of T)(parent).FirstOrDefault()
    End Function

    ''' <summary>Every descendant of parent of type T, depth first.</summary>
    Public Iterator Function FindVisualChildren(Of T As DependencyObject)(parent As DependencyObject) As IEnumerable(Of T)
        If parent Is Nothing Then Return
        For index = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, index)
            If TypeOf child Is T Then Yield DirectCast(child, T)
            For Each descendant In FindVisualChildren(Of T)(child)
                Yield descendant
            Next
        Next
    End Function

End Module
End Namespace
