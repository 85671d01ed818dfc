Imports GaldeLio.Multimedia5

Namespace SmoothStream5
''' <summary>
''' EventArgs-derived class to supply event parameters to recipients
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class LevelChangedEventArgs
  Inherits EventArgs
  ''' <summary>
  ''' A public field, so recipients read it directly and can overwrite it.
  ''' </summary>
  Public Levels As LevelsStructure

  Public Sub New(newLevels As LevelsStructure)
    Levels = newLevels
  End Sub
End Class

End Namespace 'GaldeLio.SmoothStream5
