' Provides a clock-face picker for hours 0 to 23. A left-button press or drag over ClockGrid is
' turned into an hour by HourFromPoint, and setting Hour then updates RotateTransformAngle and the
' PieSlice wedge radius. Points within AM_RADIUS of the centre give hours 0 to 11, and points out
' to PM_RADIUS give 12 to 23. Hour is a dependency property whose coerce callback clamps it and
' whose change callback re-enters the CLR setter, so rotation and radius follow however the value
' is set.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Input

Namespace Common5


    ''' <summary>
    ''' Draws a filled wedge centred in its render area, from 60 to 90 degrees counterclockwise from
    ''' east, which is the sector between twelve and one o'clock; showing any other hour needs a
    ''' transform applied from outside.
    ''' </summary>
    Public Class PieSlice
        Inherits System.Windows.Shapes.Shape

        ''' <summary>
        ''' Angles in degrees in maths orientation; their 30-degree gap is one of twelve hour
        ''' sectors.
        ''' </summary>
        Private _StartAngle As Double = 60
        Private _EndAngle As Double = 90

        ''' <summary>
        ''' The default is PM_RADIUS. AffectsRender redraws the slice each time the Hour
        ''' setter switches the radius.
        ''' </summary>
        Private Shared radiusMetadata As FrameworkPropertyMetadata = New FrameworkPropertyMetadata(HourChooser.PM_RADIUS, FrameworkPropertyMetadataOptions.[AffectsRender], Nothing)

        Public Shared ReadOnly RadiusProperty As DependencyProperty = DependencyProperty.Register("Radius", GetType(Double), GetType(PieSlice), radiusMetadata)

        Public Property Radius() As Double
            Get
                Return CType(GetValue(RadiusProperty), Double)
            End Get
            Set(ByVal value As Double)
                SetValue(RadiusProperty, value)
            End Set
        End Property

        Protected Overrides ReadOnly Property DefiningGeometry() As System.Windows.Media.Geometry
            Get
                Dim width As Double = Math.Max(0.0, RenderSize.Width - Me.StrokeThickness)
                Dim height As Double = Math.Max(0.0, RenderSize.Height - Me.StrokeThickness)

                Dim startPt As New Point()
                Dim endPt As New Point()
                ' Converts polar to Cartesian with y pointing up; the figure below subtracts Y
                ' from the centre because screen Y grows downward. With Radius 53, 90 degrees
                ' gives (0, 53), drawn 53 units above the centre.
                startPt.X = Radius * Math.Cos(_StartAngle * Math.PI / 180.0)
                startPt.Y = Radius * Math.Sin(_StartAngle * Math.PI / 180.0)

                endPt.X = Radius * Math.Cos(_EndAngle * Math.PI / 180.0)
                endPt.Y = Radius * Math.Sin(_EndAngle * Math.PI / 180.0)

                Dim myStreamGeom As New StreamGeometry
                Using sgc = myStreamGeom.Open
                    sgc.BeginFigure(New Point(Me.RenderSize.Width / 2 + startPt.X, Me.RenderSize.Height / 2 - startPt.Y), True, True)
                    ' Sweeps counterclockwise from start to end; the large-arc flag is set only
                    ' when the sweep exceeds 180 degrees, and for 60 to 90 it is false.
                    sgc.ArcTo(New Point(Me.RenderSize.Width / 2 + endPt.X, Me.RenderSize.Height / 2 - endPt.Y),
                              New System.Windows.Size(Radius, Radius),
                              0,
                              (_EndAngle - _StartAngle) > 180, ' islargearc
                              SweepDirection.Counterclockwise,
                              True,
                              False)

                    ' BeginFigure was opened as closed and filled, so after this line back to the
                    ' centre the path is closed into a solid wedge.
                    sgc.LineTo(New Point(Me.RenderSize.Width / 2, Me.RenderSize.Height / 2), True, False)
                End Using

                Return myStreamGeom
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Interaction logic for HourChooser.xaml
    ''' </summary>
    Partial Public Class HourChooser
        Inherits System.Windows.Controls.UserControl

        Implements System.ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Callers must pass the exact property name, because listeners match on that string.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As [String])
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
        End Sub

        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Distances from the ClockGrid centre: up to AM_RADIUS picks 0 to 11, beyond that up to
        ''' PM_RADIUS picks 12 to 23, and anything farther is ignored. The slice radius uses the
        ''' same two values.
        ''' </summary>
        Public Const AM_RADIUS As Double = 31.5
        Public Const PM_RADIUS As Double = 53
        ''' <summary>
        ''' Set on a left press and cleared on release, so mouse moves change the hour only while
        ''' dragging.
        ''' </summary>
        Private _LeftMouseDown As Boolean


        ''' <summary>
        ''' Degrees to turn the hour display, set by Hour to hour times 30. The change event is
        ''' raised only when the value differs, so setting the same hour again stays quiet.
        ''' </summary>
        Public Property RotateTransformAngle() As Double
            Set(ByVal value As Double)
                If Not _RotateTransformAngle.Equals(value) Then
                    _RotateTransformAngle = value
                    NotifyPropertyChanged("RotateTransformAngle")
                End If
            End Set
            Get
                Return _RotateTransformAngle
            End Get
        End Property
        Private _RotateTransformAngle As Double

        ''' <summary>
        ''' Half the rendered width of ClockGrid. This is zero before the first layout, which is why
        ''' Loaded raises a change for it.
        ''' </summary>
        Public ReadOnly Property TransformCentre() As Double
            Get
                Return ClockGrid.RenderSize.Width / 2
            End Get
        End Property


        '**************** MOUSE HANDLERS **********************
        Private Sub HourChooser_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
            ' The press itself already picks an hour, as well as starting the drag.
            If e.LeftButton = Input.MouseButtonState.Pressed Then
                _LeftMouseDown = True
                HandleLeftMouseEvent(e.GetPosition(ClockGrid))
            End If

        End Sub

        Private Sub HourChooser_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
            If _LeftMouseDown = True Then
                HandleLeftMouseEvent(e.GetPosition(ClockGrid))
            End If
        End Sub

        Private Sub HourChooser_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
            ' Nothing converts to the zero enum value, MouseButtonState.Released, so the flag is
            ' cleared once the left button is up.
            If e.LeftButton = Nothing Then
                _LeftMouseDown = False
            End If
        End Sub

        '**************** IMPLEMENTATION **********************
        Private Sub HandleLeftMouseEvent(ByVal pt As Point)
            ' The point is relative to ClockGrid, so HourFromPoint takes the centre as half of the
            ' grid's rendered size.
            Dim newHour As Integer = HourFromPoint(pt, New Point(ClockGrid.RenderSize.Width, ClockGrid.RenderSize.Height))
            ' -1 means the point lies beyond the outer ring or on the centre, and the hour stays as it was.
            If newHour > -1 Then
                Me.Hour = newHour
            End If
        End Sub


        Public Property HourOpacity() As System.Double
            Get
                Return CType(Me.GetValue(HourOpacityProperty), Double)
            End Get
            Set(ByVal value As Double)
                SetValue(HourOpacityProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 0.4. The coerce callback clamps every value into 0 to 1, so 1.7 is stored as
        ''' 1 and -0.2 as 0.
        ''' </summary>
        Private Shared hourOpacityMetadata As System.Windows.PropertyMetadata = New PropertyMetadata(0.4, Nothing, New System.Windows.CoerceValueCallback(AddressOf CoerceHourOpacity))
        Public Shared ReadOnly HourOpacityProperty As System.Windows.DependencyProperty = DependencyProperty.Register("HourOpacity", GetType(Double), GetType(HourChooser), hourOpacityMetadata)

        Private Shared Function CoerceHourOpacity(ByVal d As System.Windows.DependencyObject, ByVal baseValue As System.Object) As System.Object
            Return Math.Max(Math.Min(CType(baseValue, Double), 1.0), 0.0)
        End Function

        Public Property HourFill() As Brush
            Get
                Return CType(GetValue(HourFillProperty), Brush)
            End Get
            Set(ByVal value As Brush)
                SetValue(HourFillProperty, value)
            End Set
        End Property
        Private Shared hourFillMetadata As PropertyMetadata = New PropertyMetadata(Brushes.DarkGreen, Nothing, Nothing)
        Public Shared ReadOnly HourFillProperty As System.Windows.DependencyProperty = DependencyProperty.Register("HourFill", GetType(Brush), GetType(HourChooser), hourFillMetadata)

        Public Property HourStroke() As Brush
            Get
                Return CType(GetValue(HourStrokeProperty), Brush)
            End Get
            Set(ByVal value As Brush)
                SetValue(HourStrokeProperty, value)
            End Set
        End Property
        Private Shared hourStrokeMetadata As New PropertyMetadata(Brushes.DarkGreen, Nothing, Nothing)
        Public Shared ReadOnly HourStrokeProperty As System.Windows.DependencyProperty = DependencyProperty.Register("HourStroke", GetType(Brush), GetType(HourChooser), hourStrokeMetadata)


        ''' <summary>
        ''' Runs after HourProperty changes by any route, including bindings that skip the CLR
        ''' setter, and pushes the value back through Hour so rotation and radius follow. The
        ''' setter's own SetValue then stores an equal value, so this callback does not fire again.
        ''' </summary>
        Private Shared Sub HourChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            CType(d, HourChooser).Hour = CType(e.NewValue, Integer)
        End Sub

        ''' <summary>
        ''' Clamps before the value is stored, so 30 becomes 23 and -4 becomes 0.
        ''' </summary>
        Private Shared Function CoerceHour(ByVal d As System.Windows.DependencyObject, ByVal baseValue As System.Object) As System.Object
            Dim clampedHour As Integer = CType(baseValue, Integer)
            ClampHour(clampedHour)
            Return clampedHour
        End Function

        Private Shared Sub ClampHour(ByRef hourValue As Integer)
            hourValue = Math.Min(hourValue, 23)
            hourValue = Math.Max(hourValue, 0)
        End Sub

        Public Property Hour() As Integer
            Get
                Return CType(Me.GetValue(HourProperty), Integer)
            End Get
            Set(ByVal value As Integer)

                ClampHour(value)
                ' Integer division gives 30 degrees per hour. Hours 12 to 23 give 360 to 690
                ' degrees, the same directions as 0 to 11; for example, 13 gives 390, which points
                ' like 1.
                RotateTransformAngle = value * (360 \ 12)
                ' Only the radius distinguishes AM from PM on screen: a short wedge for 0 to 11
                ' and a long one for 12 to 23.
                If value < 12 Then
                    PieSlice.Radius = AM_RADIUS
                Else
                    PieSlice.Radius = PM_RADIUS
                End If

                SetValue(HourProperty, value)
            End Set
        End Property

        Private Shared hourMetadata As PropertyMetadata = New PropertyMetadata(0, New PropertyChangedCallback(AddressOf HourChanged), New System.Windows.CoerceValueCallback(AddressOf CoerceHour))
        Public Shared ReadOnly HourProperty As System.Windows.DependencyProperty = DependencyProperty.Register("Hour", GetType(Integer), GetType(HourChooser), hourMetadata)

        ''' <summary>
        ''' Returns -1 for a point exactly on the centre, where no angle exists, or for one beyond
        ''' PM_RADIUS; otherwise it returns an hour from 0 to 23.
        ''' </summary>
        Private Function HourFromPoint(ByVal pt As Point, ByVal origin As Point) As Integer
            ' Adjust coordinates to clock centre origin
            Dim x As Double = Math.Abs(pt.X - (ClockGrid.RenderSize.Width / 2))
            Dim y As Double = Math.Abs(pt.Y - (ClockGrid.RenderSize.Height / 2))

            ' Night end (am) & day end (pm) of slice
            Dim hyp As Double = Math.Sqrt((x ^ 2) + (y ^ 2))

            If hyp > PM_RADIUS Then
                ' Out side of circle's radius so not site
                Return -1
            End If
            If hyp = 0 Then
                Return -1
            End If
            ' The arcsine of the vertical share gives 0 to 90 degrees from the horizontal axis in
            ' every quadrant. The branches below turn this into an angle clockwise from east,
            ' running from -90 at twelve o'clock up to below 270.
            Dim angle As Double = RadiansToDegrees(Math.Asin(y / hyp))

            ' A point directly above or below the centre takes the East branch. Northeast becomes
            ' negative, southeast is kept, southwest becomes 180 minus the angle, and northwest
            ' becomes 180 plus it.
            If pt.X >= ClockGrid.RenderSize.Width / 2 Then
                ' East
                If pt.Y <= ClockGrid.RenderSize.Height / 2 Then
                    ' NorthEast
                    angle = -angle ' -ve rotation
                Else
                    ' SouthEast
                    ' No change needed
                End If
            Else
                ' West
                If pt.Y > ClockGrid.RenderSize.Height / 2 Then
                    ' SouthWest
                    angle = 90 + (90 - angle)
                Else
                    ' NorthWest
                    angle = 180 + angle
                End If
            End If

            ' Adding 90 makes twelve o'clock zero, and each 30 degrees is one hour, rounded down.
            ' For a point 20 right and 20 above the centre, the distance is about 28.3 and the
            ' angle -45, so 45/30 = 1.5 gives 1. A point 30 right and 30 up is about 42.4 away,
            ' past AM_RADIUS, so it gives 13.
            Dim retVal As Integer = CType(Int((angle + 90) / 30), Integer)
            If hyp > AM_RADIUS Then
                retVal += 12 ' Within pm hand's radius
            End If
            Return retVal
        End Function

        Private Function RadiansToDegrees(ByRef radians As Double) As Double
            Return radians * (180 / Math.PI)
        End Function

        ''' <summary>
        ''' Loaded is raised after the control has been measured and arranged, so listeners
        ''' re-reading TransformCentre now get the grid's real width.
        ''' </summary>
        Private Sub HourChooser_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
            NotifyPropertyChanged("TransformCentre")
        End Sub

    End Class
End Namespace
