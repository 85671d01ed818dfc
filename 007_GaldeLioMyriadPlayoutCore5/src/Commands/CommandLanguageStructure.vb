Namespace Commands


''' <summary>Command Language Definitions</summary>
Public Structure CommandLanguageStructure

#Region " Public Properties "

    ''' <summary>
    ''' There is no constructor, so a default instance has Caption, Verb and Notes all Nothing.
    ''' </summary>
    Private _Caption As String
    ''' <summary>The Command Caption</summary>
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            _Caption = value
        End Set
    End Property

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
#Region " Public Properties - Read Only "

    ''' <summary>Returns a Formatted Command</summary>
    ''' <returns>A valid Formatted Command for execution purposes</returns>
    Public ReadOnly Property Format As String
        Get
            ' Only Verb is used; Caption and Notes never appear. An unset Verb yields "" rather
            ' than Nothing, because String.Format writes a null argument as empty.
            Return String.Format("{0}", Verb)
        End Get
    End Property

#End Region

End Structure

End Namespace
