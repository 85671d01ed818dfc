Imports GaldeLio.Common5.Forms

Namespace Commands

''' <summary>Defines the Command Details</summary>
Public Structure CommandDetailsStructure


#Region " Public Properties "

    ''' <summary>The Area related to the Command </summary>
    Public Property Area As AreaEnum

    Private _Verb As String
    ''' <summary>The Command Verb</summary>
    Public Property Verb As String
        Get
            Return _Verb
        End Get
        Set(value As String)
            _Verb = value
        End Set
    End Property

    Private _Description As String
    ''' <summary>The Description of the Command</summary>
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    Private _Parameters As String
    ''' <summary>The Expected Format of the Parameter/s</summary>
    Public Property Parameters As String
        Get
            Return _Parameters
        End Get
        Set(value As String)
            _Parameters = value
        End Set
    End Property

    Private _Notes As String
    ''' <summary>The additional notes for the Command</summary>
    Public Property Notes As String
        Get
            Return _Notes
        End Get
        Set(value As String)
            _Notes = value
        End Set
    End Property

#End Region
#Region " Public Methods "

    ''' <summary>Instantiates a <see cref="CommandDetailsStructure"/></summary>
    ''' <param name="area">The <see cref="AreaEnum"/> defining the Command Area</param>
    Public Sub New(area As AreaEnum)
        ' Me.New() clears Verb, Description, Parameters and Notes to Nothing before Area is set.
        Me.New()
        Me.Area = area
    End Sub

#End Region

    ''' <summary>The Command Summary</summary>
    ''' <returns>The Command Summary for display purposes</returns>
    Public ReadOnly Property Summary As String
        Get
            ' Always writes the parentheses, even with no Parameters, so Verb Play with
            ' Description Starts gives "<area>.Play() - Starts". Format drops the empty brackets.
            Return String.Format("{0}.{1}({2}) - {3}", Area.ToString, Verb, Parameters, Description)
        End Get
    End Property

    ''' <summary>Returns a Formatted Command</summary>
    ''' <returns>A valid Formatted Command for execution purposes</returns>
    Public ReadOnly Property Format As String
        Get
            ' Nothing and "" both fail this test, so a command without parameters is formatted as
            ' "<area>.<verb>" with no brackets.
            If Parameters > "" Then
                Return String.Format("{0}.{1}({2})", Area.ToString, Verb, Parameters)
            Else
                Return String.Format("{0}.{1}", Area.ToString, Verb)
            End If
        End Get
    End Property

End Structure

End Namespace
