' Draws a small black triangle near the right edge of an adorned element, pointing up for
' ascending and down for descending. The direction is fixed when the adorner is constructed.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Namespace SmoothStream5
Public Class SortAdorner
  Inherits Adorner

  Public Property Direction As ListSortDirection
    Private Set(value As ListSortDirection)
      m_Direction = value
    End Set
    Get
      Return m_Direction
    End Get
  End Property

  Public Sub New(element As UIElement, dir As ListSortDirection)
    MyBase.New(element)
    Me.Direction = dir
  End Sub

  Protected Overrides Sub OnRender(drawingContext As System.Windows.Media.DrawingContext)
    MyBase.OnRender(drawingContext)
    ' Elements narrower than 20 units get no arrow; otherwise the 7-by-4 shape is placed 15 units
    ' from the right edge and roughly centred vertically, so a 100-by-25 element puts it at (85,
    ' 10).
    If Not Me.AdornedElement.RenderSize.Width < 20.0R Then

      Dim transform As New TranslateTransform(Me.AdornedElement.RenderSize.Width - 15.0R,
                                              (Me.AdornedElement.RenderSize.Height - 5.0R) / 2.0R)
      drawingContext.PushTransform(transform)
      Dim geometry As Geometry = SortAdorner.ascGeometry
      If Me.Direction = ListSortDirection.Descending Then geometry = SortAdorner.descGeometry
      drawingContext.DrawGeometry(Brushes.Black, Nothing, geometry)
      drawingContext.Pop()
    End If
  End Sub

  ''' <summary>
  ''' Each shape is parsed once and shared by every SortAdorner instance.
  ''' </summary>
  Private Shared ReadOnly ascGeometry As Geometry = Geometry.Parse("M 0 4 L 3.5 0 L 7 4 Z")
  Private Shared ReadOnly descGeometry As Geometry = Geometry.Parse("M 0 0 L 3.5 4 L 7 0 Z")

  Private m_Direction As ListSortDirection
End Class
End Namespace
