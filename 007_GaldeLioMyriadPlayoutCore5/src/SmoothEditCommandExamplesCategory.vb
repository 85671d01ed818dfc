''' <summary>
''' Groups a list of command examples under one command area type.
''' </summary>
Public Class SmoothEditCommandExamplesCategory

  Public Property CategoryType As Commands.AreaEnum
  Public Property Examples As List(Of Commands.CommandExampleStructure)

End Class
