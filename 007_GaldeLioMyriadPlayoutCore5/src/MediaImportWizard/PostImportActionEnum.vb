Imports System.ComponentModel

Namespace MediaImportWizard
''' <summary>
''' Specifies the behaviour of the media import process execution after the successful import
''' </summary>
Public Enum PostImportActionEnum
    ''' <summary>
    ''' Leaves source files as they are
    ''' </summary>
    <Description("Leave the source files where they are")> LeaveAsIs

    ''' <summary>
    ''' Moves the successful source files into the Imported subdirectory
    ''' </summary>
    <Description("Move successfully imported source files to an Imported sub-directory")> MoveToImported

    ''' <summary>
    ''' Deletes source files
    ''' </summary>
    <Description("Delete the source files")> Delete
End Enum
End Namespace
