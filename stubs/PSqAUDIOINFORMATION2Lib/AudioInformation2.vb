' Stand-in for the PSq audio information COM library (PSqAUDIOINFORMATION2Lib): reads the tags of
' one audio file and writes them into another, handing the tag work on to TagLibSharp.
Namespace PSqAUDIOINFORMATION2Lib
    Public Class AudioInformation2
        Private ReadOnly _Tag As New TagLib.Id3v2.Tag()

        Public Sub GetAudioInformation(filename As String)
            Using source As TagLib.File = TagLib.File.Create(filename)
                _Tag.Clear()
                source.Tag.CopyTo(_Tag, True)
            End Using
        End Sub

        Public Sub SetAudioInformation(filename As String)
            Using destination As TagLib.File = TagLib.File.Create(filename)
                Dim target As TagLib.Tag = If(TypeOf destination Is TagLib.Riff.File, destination.GetTag(TagLib.TagTypes.RiffInfo, True), destination.Tag)
                _Tag.CopyTo(target, True)
                destination.Save()
            End Using
        End Sub
    End Class
End Namespace
