' Holds a list file's column headers and rows, which derived classes fill by overriding ReadAsync.
' AssignListFileFields then classifies each header against supplied field definitions. A header
' whose caption appears in a definition's Fields becomes Predefined, with that definition's Type
' as its Destination. Any other header becomes Dynamic with the CUSTOM_FIELD destination. Rows
' hold their cells, parse errors and the list file they belong to.
Imports System.IO

''' <summary>
''' Base class for various types of list files
''' </summary>
<DebuggerDisplay("{FileInfo.FullName}")>
Public MustInherit Class ListFileBase

    ''' <summary>
    ''' Sentinel Destination for headers that match no field definition, chosen outside the range of
    ''' definition types.
    ''' </summary>
    Public Const CUSTOM_FIELD As Integer = -999

    Protected _fileInfo As FileInfo

    Private _Headers As New List(Of ListFileHeader)
    Private _Rows As New List(Of ListFileRow)

    Sub New(file As FileInfo)
        _fileInfo = file
        _Headers = New List(Of ListFileHeader)
        _Rows = New List(Of ListFileRow)
    End Sub

    Public ReadOnly Property FileInfo As FileInfo
        Get
            Return _fileInfo
        End Get
    End Property

    Public ReadOnly Property Headers As List(Of ListFileHeader)
        Get
            Return _Headers
        End Get
    End Property

    Public ReadOnly Property Rows As List(Of ListFileRow)
        Get
            Return _Rows
        End Get
    End Property

    Public MustOverride Function ReadAsync(silentMode As Boolean) As Threading.Tasks.Task

    ''' <summary>
    ''' Run after Headers has been filled; every header's Type and Destination are overwritten, so
    ''' calling it again with other definitions reclassifies all of them.
    ''' </summary>
    Public Sub AssignListFileFields(fieldDefs As IEnumerable(Of FieldDef))

        For Each header In Headers

            Dim found = False

            ' Go through the field definitions provided
            For Each fieldDef In fieldDefs

                ' Does this match?
                If Array.IndexOf(fieldDef.Fields, header.Caption) > -1 Then

                    ' Yes!
                    header.Type = ListFileHeader.HeaderTypeEnum.Predefined
                    ' Type is already an Integer, so Val and CInt keep its value, e.g. 5 stays 5.
                    header.Destination = CInt(Val(fieldDef.Type))
                    found = True
                    ' The first matching definition wins; later definitions listing the same
                    ' caption are ignored.
                    Exit For

                End If

            Next

            ' Not found! Must be a custom field
            If Not found Then
                header.Type = ListFileHeader.HeaderTypeEnum.Dynamic
                header.Destination = CUSTOM_FIELD
            End If

        Next

    End Sub

End Class

Public Class FieldDef
    Public Type As Integer
    Public Fields() As String
End Class

<DebuggerDisplay("{Caption} {Type} Destination: {Destination}")>
Public Class ListFileHeader
    Public Index As Integer
    Public Caption As String
    Public Type As HeaderTypeEnum
    Public Destination As Integer

    Public Enum HeaderTypeEnum
        None = 0
        Predefined = 1
        Dynamic = 2
    End Enum

End Class

<DebuggerDisplay("{ListFile.FileInfo.FullName}")>
Public Class ListFileRow
    Public RowIndex As Integer
    Public Cells As New List(Of ListFileCell)
    Public ParseErrors As New List(Of ParseError)
    Public ListFile As ListFileBase
End Class

<DebuggerDisplay("Index: {ColumnIndex} Value: {Value}")>
Public Class ListFileCell
    Public ColumnIndex As Integer
    Public Value As String
    Public WillParse As Boolean
End Class
