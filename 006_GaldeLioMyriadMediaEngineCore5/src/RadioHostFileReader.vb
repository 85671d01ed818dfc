' Reads a timing trailer from the last 1024 bytes of a media file. The end time and extro offset
' are 16-bit integers at fixed offsets after a HEAD marker, and cue points are ASCII digits after
' a 128128 marker. ReadFromFile builds an InfoClass, publishes it through Info and returns True
' only on success. PatternAt finds the marker's byte index, and CuePoint turns raw values into
' times.
Imports System.IO
Imports System.Text
Imports GaldeLio.Common5.Logging

Public Class RadioHostFileReader
#Region "Constants"
  Const READ_OFFSET = 1024
  Const START_MARKER = "HEAD"
  Const END_MARKER = "TCH"
  Const CUEPOINTS_MARKER = "128128"
#End Region

#Region "Properties"
  ''' <summary>
  ''' Nothing until a read succeeds; each ReadFromFile call clears it first, so a failed read never
  ''' leaves stale data.
  ''' </summary>
  Public ReadOnly Property Info As InfoClass
#End Region

  Public Function ReadFromFile(file As String) As Boolean

    EnterMethod2(DebugMode.Normal)
    Try
      _Info = Nothing
      Dim result As New InfoClass

      Dim buffer(READ_OFFSET - 1) As Byte
      Dim bytesRead As Integer
      Using stream As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        stream.Seek(-READ_OFFSET, SeekOrigin.End)
        bytesRead = stream.Read(buffer, 0, READ_OFFSET)
      End Using

      If bytesRead < READ_OFFSET Then
        Exit Function
      End If

      ' ASCII decoding gives one character per byte, so string indexes here equal byte indexes in
      ' buffer.
      Dim s As String = Encoding.ASCII.GetString(buffer)

      If Not s.Contains(START_MARKER) Then
        Exit Function
      End If

      Dim headIndex As Integer = -1
      Try
        headIndex = PatternAt(buffer, Encoding.ASCII.GetBytes(START_MARKER)).First
      Catch ex As Exception
        Exit Function
      End Try
      s = s.Substring(s.IndexOf(START_MARKER))

      ' Cuts the text at the first TCH after HEAD, if there is one, so cue parsing stops there.
      If s.IndexOf(END_MARKER) > 0 Then
        s = s.Substring(0, s.IndexOf(END_MARKER))
      End If

      Try
        ' The value counts twentieths of a second: 200 gives 200*5/100 = 10 seconds. BitConverter
        ' uses machine byte order, and an index past the buffer is reported and skipped.
        Dim itemEnd As UInt16 = BitConverter.ToUInt16(buffer, headIndex + 8)
        If itemEnd > 0 Then
          result.End = TimeSpan.FromSeconds((itemEnd * 5) / 100)
        End If
      Catch ex As Exception
        ReportError("reading the END value", ex, True)
      End Try

      Try
        Dim itemExtroOffset As Short = BitConverter.ToInt16(buffer, headIndex + 20)
        If itemExtroOffset > 0 Then
          ' Stored as a positive count but kept as a negative time: 100 becomes -5 seconds.
          result.ExtroOffset = TimeSpan.FromSeconds(-((itemExtroOffset * 5) / 100))
        End If
      Catch ex As Exception
        ReportError("reading the EXTRO value", ex, True)
      End Try

      s = s.Substring(4) ' remove head
      s.Substring(0, 9) ' Random bytes
      s = s.Substring(9) ' remove random
      If s.Contains(CUEPOINTS_MARKER) Then
        s = s.Substring(s.IndexOf(CUEPOINTS_MARKER) + CUEPOINTS_MARKER.Length)
        ' Three ASCII digits: Val turns "003" into 3, which drives three loop passes that each
        ' consume 13 characters (6 skipped, 7 parsed).
        Dim numberOfCues As String = s.Substring(0, 3) 'Number of Cues
        s = s.Substring(3)
        If s.Length > 6 Then
          s.Substring(0, 6) ' Seems unnecessary but will include them for information purposes
          Append($"found {numberOfCues} cue Points", DebugMode.Normal, DebugIndent.None)
          For i As Double = 0 To Val(numberOfCues) - 1
            s = s.Substring(6) 'Remove Cue Junk
            Dim cueNumber As String = s.Substring(0, 7)
            Dim cuetypecounter As String = cueNumber.Substring(0, 4)
            Dim cueTime As String = cueNumber.Substring(4)
            result.CuePoints.Add(New CuePoint(Val(cueTime), Val(cuetypecounter)))
            s = s.Substring(7)
          Next
        End If
      End If

      _Info = result
      Return True

    Catch ex As Exception
      AppendException2(ex)
      Throw
    Finally
      ExitMethod2(DebugMode.Normal)
    End Try

  End Function

  Public Structure CuePoint
      
#Region "Properties"
    Public Enum CuePointTypeEnum
      TalkTime = 0
      TalkTimeStart = 1
      TalkTimeEnd = 2
      RefrainStart = 3
      RefrainEnd = 4
    End Enum
    
    Public Property Type As CuePointTypeEnum
    Public Property Value As Integer
#End Region

#Region "Constructor"
    Public Sub New(type As Integer, value As Integer)
      Me.Type = type
      Me.Value = value
    End Sub
#End Region

#Region "Functions"
    Public ReadOnly Property CueTime As TimeSpan
      Get
        ' Example: Value 201 gives ((201-1)/2)/10 = 10 seconds.
        Return TimeSpan.FromSeconds(((Value - 1) / 2) / 10)
      End Get
    End Property
#End Region

  End Structure

  Public Class InfoClass
    
#Region "Constructor"
    Public Sub New()
      ' -1 second marks a value not found in the file; it stays when the stored count is not
      ' positive.
      [End] = TimeSpan.FromSeconds(-1)
      ExtroOffset = TimeSpan.FromSeconds(-1)
      CuePoints = New List(Of CuePoint)
    End Sub
#End Region

#Region "Properties"
    Public Property [End] As TimeSpan
    Public Property ExtroOffset As TimeSpan
    Public Property CuePoints As List(Of CuePoint)
#End Region

  End Class
    
#Region "Helper Functions"
    Friend Shared Iterator Function PatternAt(source As Byte(), pattern As Byte()) As IEnumerable(Of Integer)
      ' Yields every match start lazily, so First stops at the first match. Near the end, Take
      ' returns fewer bytes than the pattern and cannot match.
      For i As Integer = 0 To source.Length - 1

        If Enumerable.SequenceEqual(source.Skip(i).Take(pattern.Length), pattern) Then
          Yield i
        End If

      Next
    End Function
    #End Region


End Class
