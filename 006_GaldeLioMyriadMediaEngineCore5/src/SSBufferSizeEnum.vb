''' <summary>
'''    Supported buffer sizes
''' </summary>
''' <remarks>Used by both Playout and SmoothStream, and snatched from SmoothStream.
''' If the version in SmoothStream is updated, then this version should be too.</remarks>
Public Enum SSBufferSizeEnum
    ''' <summary>
    ''' Standard is zero, so a default or unset value selects standard buffers. The Description
    ''' texts are separate from member names, so renaming a member leaves the displayed text
    ''' unchanged.
    ''' </summary>
    <ComponentModel.Description("Standard buffers")> Standard = 0
    ' on decompression buffers of 0.25 second 8 deep 
    ' DVI Output buffering of 0.5 second
    ' DSound buffers of 5 buffers of 0.625 second
    ' and a Delay Stream 10 deep of 2 seconds
    <ComponentModel.Description("Extended buffers")> Extended = 1
    ' on decompression buffers of 0.5 second 8 deep 
    ' DVI Output buffering of 1 second
    ' DSound buffers of 14 buffers of 2.5 seconds
    ' and a Delay Stream 12 deep of 3 seconds
    <ComponentModel.Description("Large buffers")> Large = 2
    ' on decompression buffers of 1 second 8 deep 
    ' DVI Output buffering of 2 seconds
    ' DSound buffers of 14 buffers of 5 seconds
    ' and a Delay Stream 15 deep of 5 seconds
End Enum
