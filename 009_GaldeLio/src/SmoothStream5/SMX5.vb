' Exposes start-up and shutdown of the Smx library, passing the chosen debug mode through.
Imports GaldeLio.Smx5

Namespace SmoothStream5
Public Module Smx5

  Public Sub InitialiseSmx5Library(debugMode As SmoothStreamSettings.SmoothStreamDebugMode)
    Smx.InitialiseLibrary(debugMode)
  End Sub

  Public Sub TerminateSmx5Library()
    Smx.TerminateLibrary()
  End Sub
End Module
End Namespace
