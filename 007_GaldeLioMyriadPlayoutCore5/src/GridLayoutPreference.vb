' Records one grid column's field name, width, position and visibility, either copied from a
' ColumnBase or left at its defaults.
Imports Xceed.Wpf.DataGrid

Public Class GridLayoutPreference

  Public Property FieldName As String
  Public Property Width As Double
  Public Property VisiblePosition As Integer
  Public Property Visible As Boolean = True

  Public Sub New()

  End Sub

  Public Sub New(ByVal fromColumn As ColumnBase)
    ' A null column leaves every default in place, so Visible stays True.
    If fromColumn IsNot Nothing Then
      With fromColumn
        FieldName = .FieldName
        Width = CDbl(.Width)
        VisiblePosition = .VisiblePosition
        Visible = .Visible
      End With
    End If
  End Sub

End Class
