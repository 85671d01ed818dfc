Imports System.Runtime.Serialization

Namespace NowPlaying

    ''' <summary>
    ''' The show on air: its reference and title (from the hour's show details) and its presenter,
    ''' as the playout sends them to the studio systems and the other playouts.
    ''' </summary>
    <DataContract>
    Public Class ShowInformation

        ''' <summary>The show's reference, e.g. "BREAKFAST".</summary>
        <DataMember> Public Property Reference As String = ""

        ''' <summary>The show's title, e.g. "The Breakfast Show".</summary>
        <DataMember> Public Property Title As String = ""

        ''' <summary>The presenter's login name.</summary>
        <DataMember> Public Property PresenterLoginName As String = ""

        ''' <summary>The presenter's name as shown.</summary>
        <DataMember> Public Property PresenterName As String = ""

        Public Overrides Function ToString() As String
            Return If(String.IsNullOrEmpty(PresenterName), $"{Reference} {Title}", $"{Reference} {Title} ({PresenterName})").Trim()
        End Function

    End Class

End Namespace
