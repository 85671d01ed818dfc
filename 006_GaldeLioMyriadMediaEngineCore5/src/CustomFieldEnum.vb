''' <summary>
''' Custom fields of a media item (CustomFields keys) that the file readers fill in themselves. They
''' sit above the numbers the library's own custom fields use.
''' </summary>
Public Enum CustomFieldEnum
    ''' <summary>The folder the audio came from (CART chunk URL).</summary>
    OriginalSourceDirectory = 1001
    ''' <summary>The store reference of the source (CART tag text STOREREF).</summary>
    StoreReference = 1002
End Enum
