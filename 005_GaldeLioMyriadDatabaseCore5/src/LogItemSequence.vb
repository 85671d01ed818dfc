' Identifies a log item by a pair of integers, an hour-based sequence base and an index within it,
' and also carries a separate Reference number. The base packs a UTC date and hour as decimal
' digits, so comparing bases compares hours, and the index orders items inside one base. The
' ordering helpers ignore Reference, while Equals includes it. The shared functions convert
' between a base and a UTC Date.
Imports System.Runtime.Serialization
Imports System.Data.SqlClient

''' <summary>
''' LogItemSequence
''' </summary>
<DataContract()>
Public Structure LogItemSequence
  ''' <summary>
  ''' With EmitDefaultValue off, a zero base is left out of the serialised data and reads back as
  ''' zero; it is written under the name Base.
  ''' </summary>
  <DataMember(EmitDefaultValue:=False, Name:="Base")>
  Public Property SequenceBase As Integer

  Public Sub New(newSequenceBase As Integer, newSequenceIndex As Integer)
    SequenceBase = newSequenceBase
    SequenceIndex = newSequenceIndex
  End Sub

  Public Sub New(newSequenceBase As Integer, newSequenceIndex As Integer, newReference As Integer)
    SequenceBase = newSequenceBase
    SequenceIndex = newSequenceIndex
    Reference = newReference
  End Sub

  <DataMember(EmitDefaultValue:=False, Name:="Index")>
  Public Property SequenceIndex As Integer

  <DataMember(EmitDefaultValue:=False)>
  Public Property Reference As Integer

  Public Shared Function GetFromSqlReader(reader As System.Data.SqlClient.SqlDataReader) As LogItemSequence
    ' For a structure, Nothing yields the default value, so a missing reader gives base, index and
    ' reference all zero.
    If reader Is Nothing Then Return Nothing
    ' Each column is read by name through DatabaseFn.SafeItem, with 0 passed as the fallback
    ' value.
    Dim result As LogItemSequence = New LogItemSequence(
      DatabaseFn.SafeItem(Of Integer)(reader, "SequenceBase", 0),
      DatabaseFn.SafeItem(Of Integer)(reader, "SequenceIndex", 0),
      DatabaseFn.SafeItem(Of Integer)(reader, "Reference", 0))
    Return result
  End Function

  Public Function IsAfter(testSequence As LogItemSequence) As Boolean
    Return IsAfter(testSequence.SequenceBase, testSequence.SequenceIndex)
  End Function

  ''' <summary>
  ''' Orders by base first and looks at the index only when the bases match: (5,3) is after (5,2),
  ''' but (4,9) is not after (5,0). Reference plays no part.
  ''' </summary>
  Public Function IsAfter(testSequenceBase As Integer, testSequenceIndex As Integer) As Boolean
    If _SequenceBase > testSequenceBase Then Return True
    If _SequenceBase < testSequenceBase Then Return False
    Return (_SequenceIndex > testSequenceIndex)
  End Function

  Public Function IsAtLeast(testSequence As LogItemSequence) As Boolean
    Return IsAtLeast(testSequence.SequenceBase, testSequence.SequenceIndex)
  End Function

  ''' <summary>
  ''' Same ordering as IsAfter, but also true when both base and index are equal.
  ''' </summary>
  Public Function IsAtLeast(testSequenceBase As Integer, testSequenceIndex As Integer) As Boolean
    If _SequenceBase > testSequenceBase Then Return True
    If _SequenceBase < testSequenceBase Then Return False
    Return (_SequenceIndex >= testSequenceIndex)
  End Function

  Public Function IsBefore(testSequence As LogItemSequence) As Boolean
    Return IsBefore(testSequence.SequenceBase, testSequence.SequenceIndex)
  End Function

  Public Function IsBefore(testSequenceBase As Integer, testSequenceIndex As Integer) As Boolean
    If _SequenceBase < testSequenceBase Then Return True
    If _SequenceBase > testSequenceBase Then Return False
    Return (_SequenceIndex < testSequenceIndex)
  End Function

  Public Function IsInRange(startSequence As LogItemSequence, endSequence As LogItemSequence) As Boolean
    ' The bounds may arrive in either order and are swapped when start lies after end, so
    ' (7,1)-(5,0) accepts (6,4) just as (5,0)-(7,1) does. Both ends are inclusive.
    If startSequence.IsAfter(endSequence) Then Return IsAtLeast(endSequence) And Not IsAfter(startSequence)
    Return IsAtLeast(startSequence) And Not IsAfter(endSequence)
  End Function


  Public Function SequenceBaseDateTimeUtc() As Date
    Return GetUtcDateTimeFromSequenceBase(SequenceBase)
  End Function

  Public Overrides Function ToString() As String
    Return $"SequenceBase={SequenceBase}, SequenceIndex={SequenceIndex}, Reference={Reference}, BaseDate={GetUtcDateTimeFromSequenceBase(SequenceBase).ToLocalTime}"
  End Function

  ''' <summary>
  ''' Unlike IsSameSequence, equality also requires the same Reference; Nothing or an object of any
  ''' other type is never equal.
  ''' </summary>
  Public Overrides Function Equals(obj As Object) As Boolean
    If Not TypeOf (obj) Is LogItemSequence Then Return False
    Dim O As LogItemSequence = DirectCast(obj, LogItemSequence)
    If O.Reference <> Reference Then Return False
    If O.SequenceBase <> SequenceBase Or O.SequenceIndex <> SequenceIndex Then Return False
    Return True
  End Function

  Public Function IsSameSequence(testItemSequence As LogItemSequence) As Boolean
    If testItemSequence.SequenceBase <> SequenceBase Or testItemSequence.SequenceIndex <> SequenceIndex Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Converts to UTC first, then packs the fields as the digits yyyyMMddHH, dropping minutes and
  ''' seconds; an Integer can hold this only up to year 2147.
  ''' </summary>
  Public Shared Function GetSequenceBaseFromUtcDateTime(dateTime As Date) As Integer
    Dim d As Date = dateTime.ToUniversalTime
    Return (d.Year * 1000000) + (d.Month * 10000) + (d.Day * 100) + d.Hour
  End Function

  Public Shared Function GetUtcDateTimeFromSequenceBase(sequenceBase As Integer) As Date
    ' Zero is the base of a default structure and maps to Date.MinValue; any other value whose
    ' digit groups are not a real month, day or hour makes the Date constructor throw.
    If sequenceBase = 0 Then Return Date.MinValue
    Return New Date(sequenceBase \ 1000000, (sequenceBase \ 10000) Mod 100, (sequenceBase \ 100) Mod 100, sequenceBase Mod 100, 0, 0, DateTimeKind.Utc)
  End Function

End Structure
