''' <summary>
''' Bits 0, 1, 3-8, 12, 14 and 15 are taken. A new flag must use a free bit (2, 9-11, 13) or it
''' merges with an existing one.
''' </summary>
<Flags>
Public Enum LogItemFlagsEnum
	'Low significant bits are reserved for item flags and status info
	''' <summary>
	''' Cannot drop item
	''' </summary>
	''' <remarks></remarks>
	NotDroppable = 1 << 0
	''' <summary>
	''' Cannot trim item
	''' </summary>
	''' <remarks></remarks>
	NotTrimmable = 1 << 1

	''' <summary>
	''' Added by the Autofiller
	''' </summary>
	AutoFilled = 1 << 3

	''' <summary>
	''' Value comes from the shift, not declaration order: Locked is bit 12 (4096).
	''' </summary>
	Locked = 1 << 12
	HourScheduled = 1 << 4
	HourAdvertsMerged = 1 << 5
	''' <summary>
	''' Show on Log has been made duplicate because of seg changes
	''' </summary>
	''' <remarks></remarks>
	HourSegEdited = 1 << 6
	''' <summary>
	''' This is to do with the End time when Music tracks are Trimmed 
	''' </summary>
	''' <remarks></remarks>
	HourInstantTrack = 1 << 7
	''' <summary>
	''' For Adlibs and Legacy support
	''' </summary>
	HourEdited = 1 << 14

	''' <summary>
	''' Added in Myriad5
	''' </summary>
	''' <remarks></remarks>
	LegacyHourRunToTime = 1 << 15
	' The names the playout's code (007) gives these values, and the values only it uses.
	AutoAdded = AutoFilled
	NeverAutoDrop = NotDroppable
	NoAutoTrimFade = NotTrimmable
	''' <summary>
	''' On a Myriad (log hand-over) item: an operator has put the missing adverts right, so the
	''' playout schedules no advert log for it
	''' </summary>
	_NoAdFixFixedByOperator = 1 << 8
End Enum

''' <summary>
''' Empty (0) has no bit, so HasFlag(Empty) is always true. Good and Bad are separate bits, so a
''' value can hold both or neither.
''' </summary>
<Flags>
Public Enum LogItemStatusEnum
	''' <summary>
	''' No status Flags
	''' </summary>
	''' <remarks></remarks>
	Empty = 0
	''' <summary>
	''' Defective in some way
	''' </summary>
	''' <remarks></remarks>
	Bad = 1 << 0
	''' <summary>
	''' Safe to go to air
	''' </summary>
	''' <remarks></remarks>
	Good = 1 << 1

	''' <summary>
	''' Item cannot be dropped or trimmed
	''' </summary>
	''' <remarks></remarks>
	SoftDeleted = 1 << 2

	''' <summary>
	''' Item cannot be played out
	''' </summary>
	''' <remarks></remarks>
	Dropped = 1 << 4
	''' <summary>
	''' Item has not yet had its Media Retrieved so cannot be judged/queued 
	''' for an autofilled
	''' </summary>
	''' <remarks></remarks>
	PendingMedia = 1 << 5
	''' <summary>
	''' Being played out now
	''' </summary>
	Playing = 1 << 3
	''' <summary>
	''' Recorded in the play log
	''' </summary>
	LogPlayed = 1 << 6
	''' <summary>
	''' Brought in from a saved log rather than scheduled
	''' </summary>
	ImportedFromSaved = 1 << 7
	''' <summary>
	''' Its media could not be found when the log was checked
	''' </summary>
	UnableToFindMedia = 1 << 8
	''' <summary>
	''' Finished with: played and logged
	''' </summary>
	Complete = 1 << 9
	' The names the playout's code (007) gives these values, and the values only it uses.
	Failed = Bad
	InProgress = Playing
	Played = LogPlayed
	Waiting = 1 << 10
	Preview = 1 << 11
	Queued = 1 << 12
	BreakEmpty = 1 << 13
	BreakNotEmpty = 1 << 14
	MarkerRunning = 1 << 15
	NewsEditing = 1 << 16
	PlaybackViaDummy = 1 << 17
	ValidationErrors = 1 << 18
	NotPlayed = 1 << 19
End Enum
