Namespace MediaImportWizard
''' <summary>
''' Specifies the current status of the import process
''' </summary>
Public Enum ImporterStatusEnum
    ''' <summary>
    ''' Inactive and ready to start/restart
    ''' </summary>
    Idle

    ''' <summary>
    ''' Reads all files from the source directory
    ''' </summary>
    ReadingFiles

    ''' <summary>
    ''' Processes the files and creates a summary
    ''' </summary>
    CreatingSummary

    ''' <summary>
    ''' Undertakes the actual import work
    ''' </summary>
    Importing

    ''' <summary>
    ''' Currently cancelling
    ''' </summary>
    Cancelling
End Enum
End Namespace
