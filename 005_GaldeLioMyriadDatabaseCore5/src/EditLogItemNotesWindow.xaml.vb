Imports GaldeLio.MyriadCore5.Live
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Edits a log item's public note: typed text, or the file name of one of the station's live
''' read scripts. OK stores it on the item (an empty note removes it).
''' </summary>
Public Class EditLogItemNotesWindow

    Private ReadOnly _Item As LogItem

    Public Sub New(item As LogItem, liveReadScripts As List(Of LiveReadScriptInfo))
        InitializeComponent()
        _Item = item
        ' The box starts with the item's existing public note, or empty when it has none; the
        ' null-conditional keeps a missing note from throwing.
        NotesTextBox.Text = If(PublicNote()?.Notes, "")
        If liveReadScripts Is Nothing OrElse liveReadScripts.Count = 0 Then
            ScriptsPanel.Visibility = Visibility.Collapsed
        Else
            ScriptsComboBox.ItemsSource = liveReadScripts
            ' A script whose Reference equals the note's text (ignoring case) is preselected, so a
            ' note that already names a script shows it chosen; with no match nothing is selected.
            ScriptsComboBox.SelectedItem = liveReadScripts.FirstOrDefault(Function(s) String.Equals(s.Reference, NotesTextBox.Text, StringComparison.InvariantCultureIgnoreCase))
        End If
    End Sub

    Private Function PublicNote() As ItemNote
        ' Only the first public note is used and changed; notes of other types are left untouched.
        Return _Item.Notes.FirstOrDefault(Function(n) n.NoteType = NoteType.NotesTypeEnum.Note_PublicNote)
    End Function

    Private Sub UseScriptButton_Click(sender As Object, e As RoutedEventArgs) Handles UseScriptButton.Click
        Dim script = TryCast(ScriptsComboBox.SelectedItem, LiveReadScriptInfo)
        ' Only fills the text box; nothing reaches the item until OK.
        If script IsNot Nothing Then NotesTextBox.Text = script.Reference
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Dim text As String = NotesTextBox.Text.Trim
        Dim note = PublicNote()
        ' Text that is empty after trimming (whitespace only, too) deletes an existing public note
        ' rather than storing a blank one.
        If text = "" Then
            If note IsNot Nothing Then _Item.Notes.Remove(note)
        ElseIf note Is Nothing Then
            _Item.Notes.Add(New ItemNote(text, NoteType.NotesTypeEnum.Note_PublicNote))
        Else
            note.Notes = text
        End If
        DialogResult = True
    End Sub

End Class
