Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.ComponentModel

Public Class SortAdorner
    Inherits Adorner

    ''' <summary>
    ''' Both triangles are 7 units wide and 4 tall, ascending pointing up and descending down;
    ''' parsed once and shared by every adorner.
    ''' </summary>
    Shared ReadOnly ascGeometry As Geometry = Geometry.Parse("M 0 4 L 3.5 0 L 7 4 Z")

    Shared ReadOnly descGeometry As Geometry = Geometry.Parse("M 0 0 L 3.5 4 L 7 0 Z")

    Public Property Direction() As ListSortDirection
        Get
            Return m_Direction
        End Get
        Private Set(ByVal value As ListSortDirection)
            m_Direction = value
        End Set
    End Property
    Private m_Direction As ListSortDirection
    ''' <summary>
    ''' Direction is fixed at construction, so showing the other direction means creating a new
    ''' adorner.
    ''' </summary>
    Public Sub New(ByVal element As UIElement, ByVal dir As ListSortDirection)
        MyBase.New(element)
        Me.Direction = dir
    End Sub

    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)

        ' Elements narrower than 20 units draw no glyph at all.
        If AdornedElement.RenderSize.Width < 20 Then
            Return
        End If

        ' Places the glyph 15 units from the right edge and about centred vertically, e.g. a 100
        ' by 25 header puts it at (85, 10), 8 units clear of the edge.
        Dim transform = New TranslateTransform(AdornedElement.RenderSize.Width - 15, (AdornedElement.RenderSize.Height - 5) / 2)
        drawingContext.PushTransform(transform)

        Dim sortGeometry = ascGeometry
        If Direction = ListSortDirection.Descending Then
            sortGeometry = descGeometry
        End If
        drawingContext.DrawGeometry(Brushes.Black, Nothing, sortGeometry)

        ' Pop undoes PushTransform so the offset does not leak into later drawing.
        drawingContext.Pop()
    End Sub

End Class
