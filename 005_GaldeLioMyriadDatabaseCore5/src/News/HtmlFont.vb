' Holds one font description (face, size, colour and bold, italic, underline flags) that raises
' PropertyChanged only when a setter receives a value different from the stored one, so bound
' views refresh on real changes alone. The parameterised constructor assigns through those same
' setters. ToJson and FromJson convert the object to and from JSON with Newtonsoft.Json, and both
' swallow any exception and return a fallback value instead.
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace News

<DebuggerDisplay("{Name}, Size {Size}")>
Public Class HtmlFont
    Implements INotifyPropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private _IsBold As Boolean
    Public Property IsBold As Boolean
        Get
            Return _IsBold
        End Get
        Set(value As Boolean)
            If Not _IsBold.Equals(value) Then
                _IsBold = value
                NotifyPropertyChanged("IsBold")
            End If
        End Set
    End Property


    Private _IsItalic As Boolean
    Public Property IsItalic As Boolean
        Get
            Return _IsItalic
        End Get
        Set(value As Boolean)
            If Not _IsItalic.Equals(value) Then
                _IsItalic = value
                NotifyPropertyChanged("IsItalic")
            End If
        End Set
    End Property

    Private _IsUnderline As Boolean
    Public Property IsUnderline As Boolean
        Get
            Return _IsUnderline
        End Get
        Set(value As Boolean)
            If Not _IsUnderline.Equals(value) Then
                _IsUnderline = value
                NotifyPropertyChanged("IsUnderline")
            End If
        End Set
    End Property

    Private _Name As String = "Tahoma"
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            ' When the stored name is Nothing, any assignment, even Nothing again, stores the
            ' value and raises the event; otherwise only a different string does, compared
            ' case-sensitively.
            If _Name Is Nothing OrElse Not _Name.Equals(value) Then
                _Name = value
                NotifyPropertyChanged("Name")
            End If
        End Set
    End Property

    Private _Size As Integer = 12
    Public Property Size As Integer
        Get
            Return _Size
        End Get
        Set(value As Integer)
            If Not _Size.Equals(value) Then
                _Size = value
                NotifyPropertyChanged("Size")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Color holds a packed ARGB integer, as produced by System.Drawing.Color.Red.ToArgb in the
    ''' settings' highlight font; the default of 0 is a fully transparent black.
    ''' </summary>
    Private _Color As Integer
    Public Property Color As Integer
        Get
            Return _Color
        End Get
        Set(value As Integer)
            If Not _Color.Equals(value) Then
                _Color = value
                NotifyPropertyChanged("Color")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates a Tahoma font with Size 12
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Values pass through the property setters, so each one that differs from the field default
    ''' raises PropertyChanged, but this runs before any handler can be attached.
    ''' </summary>
    Public Sub New(face As String, colour As Integer, bold As Boolean, italic As Boolean, underline As Boolean, fontSize As Integer)
        Name = face
        Color = colour
        IsBold = bold
        IsItalic = italic
        IsUnderline = underline
        Size = fontSize
    End Sub

    ''' <summary>
    ''' Get the serialized JSON text
    ''' </summary>
    ''' <returns></returns>
    Public Function ToJson() As String
        ' If serialization throws, the empty string is returned instead of an exception reaching
        ' the caller.
        Dim temp As String = ""
        Try
            temp = JsonConvert.SerializeObject(Me)
        Catch ex As Exception
        End Try
        Return temp
    End Function

    ''' <summary>
    ''' Create a new instance of HtmlFont from a string of json text
    ''' </summary>
    ''' <param name="json"></param>
    ''' <returns></returns>
    Public Shared Function FromJson(json As String) As HtmlFont
        ' Starting from a default instance means a failed parse returns a Tahoma size 12 font
        ' rather than throwing.
        Dim temp As New HtmlFont
        Try
            temp = JsonConvert.DeserializeObject(Of HtmlFont)(json)
        Catch ex As Exception
        End Try
        Return temp
    End Function
End Class


End Namespace
