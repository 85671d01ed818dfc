' Captioned filter entry with no state of its own. Both constructors pass straight through to
' FilterItemBase.
Imports GaldeLio.MyriadDatabaseCore5

Public Class MediaFilterScript
  Inherits FilterItemBase

#Region " Constructors "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(caption As String)
    MyBase.New(caption)
  End Sub

#End Region
  
End Class
