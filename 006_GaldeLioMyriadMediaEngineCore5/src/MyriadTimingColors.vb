' Central palette for media timing markers, giving each marker kind one colour as a WPF Color, a
' WPF Brush and a System.Drawing Color. GetColorByTimingPoint and GetBrushByTimingPoint map a
' timing point to the WPF pair by reading these properties, so changing a property's colour
' changes both lookups. Keep the three members of each region matching. Intro and Now Playing Info
' share green.
Imports GaldeLio.Common5.Logging
Imports System.ComponentModel
Imports System.Windows.Media

Public Structure MyriadTimingColors

  ''' <summary>
  ''' VB requires a Structure to declare at least one instance field, and every other member here is
  ''' Shared, so this byte exists only to satisfy that rule.
  ''' </summary>
  Private _unused As Byte

  Public Shared Function GetColorByTimingPoint(point As MediaItemTimingPointsEnum) As Color
    ' Cases are tested top to bottom, so a point valued 1500 returns LoopInfoWpf (orange) and 2500
    ' returns NowPlayingInfoWpf. Any enum member valued inside 1000 to 2999 is caught by those
    ' ranges before the Extro case is reached, and unmatched values fall through to black.
    Select Case point
      Case MediaItemTimingPointsEnum.MediaLength : Return MyriadTimingColors.MediaLengthWpf
      Case MediaItemTimingPointsEnum.Intro : Return MyriadTimingColors.IntroWpf
      Case MediaItemTimingPointsEnum.IntroMid : Return MyriadTimingColors.IntroMidWpf
      Case MediaItemTimingPointsEnum.Hook : Return MyriadTimingColors.HookWpf
      Case 1000 To 1999 : Return MyriadTimingColors.LoopInfoWpf
      Case 2000 To 2999 : Return MyriadTimingColors.NowPlayingInfoWpf
      Case MediaItemTimingPointsEnum.Extro : Return MyriadTimingColors.ExtroWpf
      Case Else : Return Colors.Black
    End Select
  End Function

  ''' <summary>
  ''' Mirrors GetColorByTimingPoint case for case; when adding a timing kind, extend both so the
  ''' colour and the brush stay in step.
  ''' </summary>
  Public Shared Function GetBrushByTimingPoint(point As MediaItemTimingPointsEnum) As Brush
    Select Case point
      Case MediaItemTimingPointsEnum.MediaLength : Return MyriadTimingColors.MediaLengthWpfBrush
      Case MediaItemTimingPointsEnum.Intro : Return MyriadTimingColors.IntroWpfBrush
      Case MediaItemTimingPointsEnum.IntroMid : Return MyriadTimingColors.IntroMidWpfBrush
      Case MediaItemTimingPointsEnum.Hook : Return MyriadTimingColors.HookWpfBrush
      Case 1000 To 1999 : Return MyriadTimingColors.LoopInfoWpfBrush
      Case 2000 To 2999 : Return MyriadTimingColors.NowPlayingInfoWpfBrush
      Case MediaItemTimingPointsEnum.Extro : Return MyriadTimingColors.ExtroWpfBrush
      Case Else : Return Brushes.Black
    End Select
  End Function

  #Region "Media Length"
  Public Shared ReadOnly Property MediaLengthWpf As Color
    Get
      Return Colors.DimGray
    End Get
  End Property
  ''' <summary>
  ''' Brushes members are shared frozen instances, so a caller that needs a modified brush must
  ''' clone it first.
  ''' </summary>
  Public Shared ReadOnly Property MediaLengthWpfBrush As Brush
    Get
      Return Brushes.DimGray
    End Get
  End Property
  ''' <summary>
  ''' The WinForms variants are not read by the two lookup functions, which return WPF types only.
  ''' </summary>
  Public Shared ReadOnly Property MediaLengthWinforms As System.Drawing.Color
    Get
      Return System.Drawing.Color.DimGray
    End Get
  End Property
  #End Region

  #Region "Intro"
  Public Shared ReadOnly Property IntroWpf As Color
    Get
      Return Colors.Green
    End Get
  End Property
  Public Shared ReadOnly Property IntroWpfBrush As Brush
    Get
      Return Brushes.Green
    End Get
  End Property
  Public Shared ReadOnly Property IntroWinforms As System.Drawing.Color
    Get
      Return System.Drawing.Color.Green
    End Get
  End Property
  #End Region

  #Region "Intro Mid"
  Public Shared ReadOnly Property IntroMidWpf As Color
    Get
      Return Colors.DarkGreen
    End Get
  End Property
  Public Shared ReadOnly Property IntroMidWpfBrush As Brush
    Get
      Return Brushes.DarkGreen
    End Get
  End Property
  Public Shared ReadOnly Property IntroMidWinforms As System.Drawing.Color
    Get
      Return System.Drawing.Color.DarkGreen
    End Get
  End Property
  #End Region

  #Region "Extro"
  Public Shared ReadOnly Property ExtroWpf As Color
    Get
      Return Colors.Red
    End Get
  End Property
  Public Shared ReadOnly Property ExtroWpfBrush As Brush
    Get
      Return Brushes.Red
    End Get
  End Property
  Public Shared ReadOnly Property ExtroWinforms As System.Drawing.Color
    Get
      Return System.Drawing.Color.Red
    End Get
  End Property
  #End Region

  #Region "Hook Mid"
  Public Shared ReadOnly Property HookWpf As Color
    Get
      Return Colors.MediumPurple
    End Get
  End Property
  Public Shared ReadOnly Property HookWpfBrush As Brush
    Get
      Return Brushes.MediumPurple
    End Get
  End Property
  Public Shared ReadOnly Property HookWinforms As System.Drawing.Color
    Get
      Return System.Drawing.Color.MediumPurple
    End Get
  End Property
  #End Region

  #Region "Loop Info"
  ''' <summary>
  ''' Returned for any timing point valued 1000 to 1999, not for a single enum member.
  ''' </summary>
  Public Shared ReadOnly Property LoopInfoWpf As Color
    Get
      Return Colors.Orange
    End Get
  End Property
  Public Shared ReadOnly Property LoopInfoWpfBrush As Brush
    Get
      Return Brushes.Orange
    End Get
  End Property
  Public Shared ReadOnly Property LoopInfoWinforms As System.Drawing.Color
    Get
      Return System.Drawing.Color.Orange
    End Get
  End Property
  #End Region

  #Region "Now Playing Info"
  ''' <summary>
  ''' Returned for any timing point valued 2000 to 2999.
  ''' </summary>
  Public Shared ReadOnly Property NowPlayingInfoWpf As Color
    Get
      Return Colors.Green
    End Get
  End Property
  Public Shared ReadOnly Property NowPlayingInfoWpfBrush As Brush
    Get
      Return Brushes.Green
    End Get
  End Property
  Public Shared ReadOnly Property NowPlayingInfoWinforms As System.Drawing.Color
    Get
      Return System.Drawing.Color.Green
    End Get
  End Property
  #End Region

End Structure
