Option Explicit On
Option Strict On
Option Infer Off


Namespace Reports
''' <summary>
''' Describes a generic item in report
''' </summary>
Public Class ReportItem
	''' <summary>
	''' Optional "thing" to anchor the data too
	''' </summary>
	Public Reference As Object
	''' <summary>
	''' Default/primary column text to display
	''' </summary>
	Public Property FirstColumn As String
	''' <summary>
	''' Secondary colmn (optional)
	''' </summary>
	Public Property SecondColumn As String
	''' <summary>
	''' Tertiary column (optional)
	''' </summary>
	Public Property ThirdColumn As String
	''' <summary>
	''' 4th column (optional)
	''' </summary>
	Public Property FourthColumn As String
	''' <summary>
	''' 5th column (optional)
	''' </summary>
	Public Property FifthColumn As String
	''' <summary>
	''' 6th column (optional)
	''' </summary>
	Public Property SixthColumn As String
	''' <summary>
	''' Parameterless constuctor
	''' </summary>
	Public Sub New()

	End Sub
	''' <summary>
	''' Constructor with 2 columns
	''' </summary>
	''' <param name="newFirstColumn">First column</param>
	''' <param name="newSecondColumn">Second column</param>
	Public Sub New(ByVal newFirstColumn As String, ByVal newSecondColumn As String)
		' The third to sixth columns stay Nothing unless they are set later.
		Me.FirstColumn = newFirstColumn
		Me.SecondColumn = newSecondColumn
	End Sub

	Public Sub New(newReference As Object, newFirstColumn As String, newSecondColumn As String)
		Reference = newReference
		FirstColumn = newFirstColumn
		SecondColumn = newSecondColumn
	End Sub

	''' <summary>
    ''' Displays the entire item concated to string
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Only the first two columns are included. Trim removes the separator when either one is
        ' Nothing or empty, so "A" with Nothing gives "A".
        Return String.Format("{0} {1}", If(FirstColumn, ""), If(SecondColumn, "")).Trim
	End Function
End Class

''' <summary>
''' A report row tagged with a station id. The parameterless constructor leaves StationId at 0.
''' </summary>
Public Class StationReportItem
	Inherits ReportItem

	Public StationId As Integer

	Public Sub New()

	End Sub
	''' <summary>
	''' Reference stays Nothing with this constructor.
	''' </summary>
	Public Sub New(stationId As Integer, newFirstColumn As String, newSecondColumn As String)
        MyBase.New(newFirstColumn, newSecondColumn)
		Me.StationId = stationId
	End Sub

	Public Sub New(stationId As Integer, newReference As Object, newFirstColumn As String, newSecondColumn As String)
        MyBase.New(newReference, newFirstColumn, newSecondColumn)
        Me.StationId = stationId
    End Sub
End Class
End Namespace
