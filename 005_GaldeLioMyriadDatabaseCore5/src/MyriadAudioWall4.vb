Imports System.IO
Imports System.Text
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Reads the companion files the version 4 AudioWall and its auto-recorder left beside audio:
''' the cart file (.lst), a fixed-size record of the cart's title, artist, timings and colour,
''' and the recorder's information file (.inf), an INI file with an [INFO] section.
''' </summary>
''' <remarks>
''' The cart record: Title and Artist (80 ANSI bytes each, padded with nulls), then six 32-bit
''' little-endian integers (TotalFileLength, MediaStart, IntroEnd, ExtroStart, MediaEnd in
''' milliseconds, Colour as an OLE BGR value); the extended record follows with Category (64
''' bytes) and Notes (256 bytes).
''' </remarks>
Friend Module MyriadAudioWall4

    Private Const TEXT_LENGTH As Integer = 80
    Private Const CATEGORY_LENGTH As Integer = 64
    Private Const NOTES_LENGTH As Integer = 256

    Friend Structure CRT_FILE_V4
        Public Title As String
        Public Artist As String
        ''' <summary>Milliseconds; negative when the cart could not be read.</summary>
        Public TotalFileLength As Integer
        Public MediaStart As Integer
        Public IntroEnd As Integer
        Public ExtroStart As Integer
        Public MediaEnd As Integer
        Public Colour As Integer
    End Structure

    Friend Structure CRT_FILE_EX_V4
        Public Classic As CRT_FILE_V4
        Public Category As String
        Public Notes As String
    End Structure

    ''' <summary>The cart of a .lst file; its Classic.TotalFileLength is -1 when the file cannot be read.</summary>
    Friend Function GetCartFromFile(fileName As String) As CRT_FILE_EX_V4
        Dim cart As New CRT_FILE_EX_V4
        cart.Classic.TotalFileLength = -1
        Try
            Using reader As New BinaryReader(File.OpenRead(fileName), Encoding.Default)
                cart.Classic.Title = ReadText(reader, TEXT_LENGTH)
                cart.Classic.Artist = ReadText(reader, TEXT_LENGTH)
                Dim totalLength As Integer = reader.ReadInt32
                cart.Classic.MediaStart = reader.ReadInt32
                cart.Classic.IntroEnd = reader.ReadInt32
                cart.Classic.ExtroStart = reader.ReadInt32
                cart.Classic.MediaEnd = reader.ReadInt32
                cart.Classic.Colour = reader.ReadInt32
                If reader.BaseStream.Length - reader.BaseStream.Position >= CATEGORY_LENGTH + NOTES_LENGTH Then
                    cart.Category = ReadText(reader, CATEGORY_LENGTH)
                    cart.Notes = ReadText(reader, NOTES_LENGTH)
                End If
                cart.Classic.TotalFileLength = totalLength
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"reading the AudioWall cart file '{fileName}'", ex, True)
        End Try
        Return cart
    End Function

    Private Function ReadText(reader As BinaryReader, length As Integer) As String
        Return Encoding.Default.GetString(reader.ReadBytes(length)).TrimEnd(ChrW(0)).Trim
    End Function

    ''' <summary>Puts a cart's title, artist, timings, colour, category and notes on an item.</summary>
    Friend Sub FillMediaFromCart(cart As CRT_FILE_EX_V4, item As MediaItem, overwriteTitles As Boolean)
        With cart.Classic
            If .Title > "" AndAlso (overwriteTitles OrElse String.IsNullOrEmpty(item.ItemTitle)) Then item.ItemTitle = .Title
            If .Artist > "" AndAlso (overwriteTitles OrElse Not item.Artists.Any) Then item.AddArtist(0, .Artist)
            If .MediaStart > 0 Then item.MediaLength.Start = TimeSpan.FromMilliseconds(.MediaStart)
            If .MediaEnd > .MediaStart Then item.MediaLength.End = TimeSpan.FromMilliseconds(.MediaEnd)
            If .IntroEnd > 0 Then item.Intro.End = TimeSpan.FromMilliseconds(.IntroEnd)
            If .ExtroStart > 0 Then item.Extro.Start = TimeSpan.FromMilliseconds(.ExtroStart)
            If .Colour <> 0 Then
                item.BackColor = Color.FromRgb(CByte(.Colour And &HFF), CByte((.Colour >> 8) And &HFF), CByte((.Colour >> 16) And &HFF))
                item.UseCustomColors = True
            End If
        End With
        If cart.Category > "" Then item.IngestCategoryName = cart.Category
        If cart.Notes > "" Then item.Notes.Add(New MediaNote(cart.Notes, NoteType.NotesTypeEnum.Notes))
    End Sub

    ''' <summary>Puts the title, artist, category and notes of a recorder's .inf file on an item.</summary>
    Friend Sub FillMediaFromInfFile(fileName As String, item As MediaItem)
        Try
            With New cINIFile(fileName)
                Dim title As String = .ReadString("INFO", "Title", "").Trim
                If title > "" Then item.ItemTitle = title
                Dim artist As String = .ReadString("INFO", "Artist", "").Trim
                If artist > "" Then item.AddArtist(0, artist)
                Dim category As String = .ReadString("INFO", "Category", "").Trim
                If category > "" Then item.IngestCategoryName = category
                Dim notes As String = .ReadString("INFO", "Notes", "").Trim
                If notes > "" Then item.Notes.Add(New MediaNote(notes, NoteType.NotesTypeEnum.Notes))
            End With
        Catch ex As Exception
            ___BRDebug.ReportError($"reading the recorder's information file '{fileName}'", ex, True)
        End Try
    End Sub

End Module
