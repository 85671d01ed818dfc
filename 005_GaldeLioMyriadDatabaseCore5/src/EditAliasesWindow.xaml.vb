Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Stations.Attributes

    ''' <summary>
    ''' Edits the other names an attribute is known by (an import matching one of them gets the
    ''' attribute). OK leaves the edited list in Aliases.
    ''' </summary>
    Public Class EditAliasesWindow

        ''' <summary>The aliases as edited (the original list until OK).</summary>
        Public ReadOnly Property Aliases As ObservableCollection(Of String)

        Public Sub New(aliases As List(Of String), attributeType As AttributeTypeInfo)
            InitializeComponent()
            Me.Aliases = New ObservableCollection(Of String)(If(aliases, New List(Of String)))
            AliasesListBox.ItemsSource = Me.Aliases
            HeaderText.Text = If(attributeType Is Nothing, "Other names for this attribute:", $"Other names for this {attributeType.Description}:")
        End Sub

        Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
            Dim newAlias As String = NewAliasTextBox.Text.Trim
            ' An alias already in the list (in any case) is not added again.
            If newAlias = "" OrElse Aliases.Any(Function(a) String.Equals(a, newAlias, StringComparison.InvariantCultureIgnoreCase)) Then Return
            Aliases.Add(newAlias)
            NewAliasTextBox.Clear()
        End Sub

        Private Sub RemoveButton_Click(sender As Object, e As RoutedEventArgs) Handles RemoveButton.Click
            Dim selected = TryCast(AliasesListBox.SelectedItem, String)
            If selected IsNot Nothing Then Aliases.Remove(selected)
        End Sub

        Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
            DialogResult = True
        End Sub

    End Class

End Namespace
