''' <summary>
''' The type of Media Editing to perform
''' </summary>
Public Enum EditMediaTypeEnum
    ''' <summary>
    ''' Use the Preference to determine the action
    ''' </summary>
    UsePreference
    ''' <summary>
    ''' Do a fast preview
    ''' </summary>
    Preview
    ''' <summary>
    ''' Do the edit in full
    ''' </summary>
    FullEdit
End Enum
