Imports GaldeLio.Common5.Forms

Namespace Commands

''' <summary>Defines the Command Example</summary>
Public Structure CommandExampleStructure

#Region " Public Properties "

    ''' <summary>The Area related to the Command </summary>
    Public Property Area As AreaEnum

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

    ''' <summary>
    ''' Stored exactly as supplied. Nothing here checks that the text belongs to Area.
    ''' </summary>
    Private _CommandText As String
    ''' <summary>The Command Text</summary>
    Public Property CommandText As String
        Get
            Return _CommandText
        End Get
        Set(value As String)
            _CommandText = value
        End Set
    End Property

#End Region
#Region " Public Methods "

    ''' <summary>Instantiates a <see cref="CommandExampleStructure"/></summary>
    ''' <param name="area">The <see cref="AreaEnum"/> defining the Command Area</param>
    Public Sub New(area As AreaEnum)
        ' Me.New() leaves Description and CommandText as Nothing until they are set.
        Me.New()
        Me.Area = area
    End Sub

#End Region

End Structure


End Namespace
