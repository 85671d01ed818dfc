''' <summary>
''' Groups a list of command details under one command area type.
''' </summary>
Public Class SmoothEditCommandCategory

  Public Property CategoryType As Commands.AreaEnum
  Public Property Commands As List(Of Commands.CommandDetailsStructure)

End Class
