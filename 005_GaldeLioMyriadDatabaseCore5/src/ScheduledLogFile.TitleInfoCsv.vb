Imports System.Data.SqlClient
Imports GaldeLio.Common5.MediaDatabase
Imports GaldeLio.MyriadCore5
Imports Newtonsoft.Json.Linq
Imports FluentFTP.Exceptions

Partial Public Class ScheduledLogFile

    '''	<summary>
    ''' Gets the title information from the timestamp line of the log file. 
    '''	</summary>
    '''	<param name="sr">Streamreader that is opened with the Music Log file.</param>
    '''	<param name="LogFileLine">String that will be returned with the next logfile line after the title line. </param>
    '''	<param name="returnHour">DateTime for the date and time that 
    '''returns from the call if successful.</param>
    '''	<param name="returnClockName">Returns the clock name,
    '''or an empty string if no clock was indicated in the log file.</param>
    '''	<returns>True if fully processed,(File and Hour changed in the log).
    '''False if there was an error in processing the log file title lines.
    '''</returns>
    Private Function MusicLogGetTitleInfo(ByVal sr As IO.StreamReader, ByRef logFileLine As String, ByRef returnHour As Date, ByRef returnClockName As String, ByVal silentMode As Boolean) As Boolean
        Dim LineLength As Integer
        Dim Result As String = ""

        ' A second character other than "*" means the date, optional start time and clock name
        ' share this one line. Otherwise the title is spread over "Date :", "Hour :" and "Clock:"
        ' lines further down.
        If Mid(logFileLine, 2, 1) <> "*" Then
            'get the title information before reading the title lines.
            Result = ModGeneral.ParseLine(logFileLine, 2, " ", LineLength, True, True)
            If Not IsDate(Result) Or LineLength = 0 Then
                ___BRDebug.ReportError("understanding the date in the Music Log '" & Result & "'", Nothing, silentMode)
                Return False
            End If
            Try
                returnHour = System.Convert.ToDateTime(Result)
                ' Marks the parsed date as local time so that later conversions to or from UTC
                ' treat it as local.
                returnHour = DateTime.SpecifyKind(returnHour, DateTimeKind.Local)
            Catch ex As Exception
                ___BRDebug.ReportError("processing the date in the Music Log '" & Result & "'", ex, silentMode)
                Return False
            End Try
            Dim HourResult As String = ModGeneral.ParseLine(logFileLine, LineLength + 1, " ", LineLength, True, True)
            If HourResult > "" Then
                Try
                    'add the time to the date if there is one on the line.
                    Dim StartTime As TimeSpan = TimeSpan.Parse(HourResult)
                    ' Only the hour part of the time counts: "14:30" adds 14 hours, and the
                    ' minutes are dropped.
                    returnHour = returnHour.AddHours(StartTime.Hours)
                Catch ex As Exception
                    ___BRDebug.ReportError("processing the time in the Music Log '" & Result & "'", ex, silentMode)
                    Return False
                End Try
            End If
            returnClockName = ""
            'get the clock name--if there is one
            If LineLength > 0 Then
                returnClockName = Mid(logFileLine, LineLength + 1)
            End If
            Return True
        End If

        Do While Not (sr.EndOfStream Or Left(logFileLine, 6).Equals("Date :", StringComparison.InvariantCultureIgnoreCase))
            'read the next line, the date line.
            logFileLine = sr.ReadLine
        Loop
        ' Reaching end of stream returns False, even when the matched line is the last one in the
        ' file.
        If sr.EndOfStream Then
            Return False
        End If
        ' This expands a two-digit year at columns 14-15, so "Date : 01/02/15" becomes "Date :
        ' 01/02/2015". A four-digit year starting "20" reads as 20 and is left alone.
        If Val(Mid(logFileLine, 14, 2)) < 20 Then logFileLine = Left(logFileLine, 13) & "20" & Mid(logFileLine, 14)

        Result = Mid(logFileLine, 7)
        Try
            returnHour = System.Convert.ToDateTime(Result)
            returnHour = DateTime.SpecifyKind(returnHour, DateTimeKind.Local)
        Catch ex As Exception
            ___BRDebug.ReportError("processing the date in the Music Log '" & Result & "'", ex, silentMode)
            Return False
        End Try
        ' A year still below 1000 is taken as a two-digit year, so year 15 becomes 2015.
        If returnHour.Year < 1000 Then
            returnHour = returnHour.AddYears(2000)
        End If
        Do While Not (sr.EndOfStream Or Left(logFileLine, 6).Equals("Hour :", StringComparison.InvariantCultureIgnoreCase))
            'read the next line, the hour line.
            logFileLine = sr.ReadLine
        Loop
        If sr.EndOfStream Then
            Return False
        End If
        Dim TimeString As String = Mid(logFileLine, 7)
        If TimeString > "" Then
            Try
                Dim StartTime As TimeSpan = System.TimeSpan.Parse(TimeString)
                ' As above, only whole hours are added, so "07:45" moves the log to 07:00.
                returnHour = returnHour.AddHours(StartTime.Hours)
            Catch ex As Exception
                ___BRDebug.ReportError("processing the time in the Music Log '" & TimeString & "'", ex, silentMode)
                Return False
            End Try
        End If
        Do While Not (sr.EndOfStream Or Left(logFileLine, 6).Equals("Clock:", StringComparison.InvariantCultureIgnoreCase))
            'read the next line which should be the clock line.
            logFileLine = sr.ReadLine
        Loop
        If sr.EndOfStream Then
            Return False
        End If
        returnClockName = Trim(Mid(logFileLine, 7))
        Return True
    End Function

    Private Function LoadCSV(ByVal fileName As String, ByVal silentMode As Boolean) As Boolean
        Try
            Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(fileName)
                MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                MyReader.CommentTokens = New String() {"#"}
                MyReader.Delimiters = New String() {","}
                MyReader.HasFieldsEnclosedInQuotes = True
                'handle header
                Dim Headers() As String = MyReader.ReadFields()
                While Not MyReader.EndOfData
                    Dim CurrentLine() As String = MyReader.ReadFields()
                    If CurrentLine.Length > 0 Then
                        'init fields 
                        Dim Id As Integer = 0
                        Dim Length As TimeSpan = TimeSpan.Zero
                        For i As Integer = 0 To Headers.Length - 1
                            ' Short rows skip the headers they have no field for.
                            If i < CurrentLine.Length Then
                                Select Case Headers(i).ToLower()
                                    Case "id", "cart", "cartno", "mediaid", "hdreference", "hdref", "harddiskreference", "cut", "cutid", "cutno"
                                        Id = Val(CurrentLine(i).Replace("""", ""))
                                        ' Once both id and length are set, the rest of the columns
                                        ' are ignored.
                                        If Length <> TimeSpan.Zero Then Exit For
                                    Case "length", "scheduledlength", "referencelength"
                                        Try
                                            ' A failed parse leaves the length at zero. Two parts,
                                            ' such as 3:45, are minutes and seconds.
                                            Dim lengthText As String = CurrentLine(i).Replace("""", "").Trim()
                                            If lengthText.Split(":"c).Length = 2 Then lengthText = "0:" & lengthText
                                            Length = TimeSpan.Parse(lengthText)
                                        Catch ex As Exception
                                        End Try
                                        If Id <> 0 Then Exit For
                                End Select
                            End If
                        Next
                        ' A row is added even if no id column was found, with Id 0.
                        AddMediaItem(Id, Length, silentMode)
                    End If
                End While
                MyReader.Close()
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("loading the CSV file '" & fileName & "'", ex, silentMode)
            Return False
        End Try


        ' Returns True once the whole file has been read. Any exception, including a missing file,
        ' stops reading and returns False, and the rows already added stay in the schedule.
        Return True
    End Function

End Class
