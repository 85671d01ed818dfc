Imports System.Threading
Imports System.Windows.Threading

Namespace Common5
''' <summary>What the program's splash window can be asked to do from the loading thread.</summary>
Public Interface ISplashScreen
    Sub LoadComplete()
    Sub Close()
    Sub MakeInvisible()
    Sub MakeVisible()
End Interface

''' <summary>
''' Starts a splash window on its own dispatcher thread, so it keeps animating while the program
''' loads; the window ends that thread when it closes.
''' </summary>
Public NotInheritable Class SplashScreen

    ''' <summary>Which splash window to show.</summary>
    Public Class SplashInfoClass
        Public Enum SplashStyleEnum
            Common
            Myriad
        End Enum

        Public Property SplashStyle As SplashStyleEnum
    End Class

    ''' <summary>Shows the splash window described by info and returns it once it is on screen.</summary>
    Public Shared Function Show(info As SplashInfoClass) As ISplashScreen
        Dim splash As ISplashScreen = Nothing
        Using shown As New ManualResetEventSlim(False)
            Dim splashThread As New Thread(
                Sub()
                    Dim window As Window = If(info?.SplashStyle = SplashInfoClass.SplashStyleEnum.Myriad,
                                              DirectCast(New MyriadSplashScreen(info), Window), New CommonSplashScreen(info))
                    splash = DirectCast(window, ISplashScreen)
                    window.Show()
                    shown.Set()
                    Dispatcher.Run()
                End Sub) With {.IsBackground = True, .Name = "Splash screen"}
            splashThread.SetApartmentState(ApartmentState.STA)
            splashThread.Start()
            shown.Wait()
        End Using
        Return splash
    End Function
End Class

End Namespace
