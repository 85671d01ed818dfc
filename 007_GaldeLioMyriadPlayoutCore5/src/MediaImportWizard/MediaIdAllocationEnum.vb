Imports System.ComponentModel

Namespace MediaImportWizard
''' <summary>
''' Specifies the allocation behaviour of Media Ids by the media importer wizard
''' </summary>
Public Enum MediaIdAllocationEnum
    ''' <summary>
    ''' Starts numbering from a specific id regardless of the file or cut Id
    ''' </summary>
    <Description("Start from a specific Id")> StartFromSpecificId

    ''' <summary>
    ''' Uses the filename as the Media Id
    ''' </summary>
    <Description("Use the filename")> UseFilename

    ''' <summary>
    ''' Uses the Cut Id specified in the file metadata as the Media Id
    ''' </summary>
    ''' <remarks>If the field is empty, will use the automatic allocation - starting from specific id, based on 
    ''' the last value of Id in the DB</remarks>
    <Description("Use the Cut Id")> UseCutId

    ''' <summary>
    ''' Automatically assigns an Id according to the Item Type specified in the file metadata
    ''' </summary>
    ''' <remarks>If being imported into a new database, will start from the specific id
    ''' If the import includes another IDs, will start on the next possible id, accordign to the type
    '''  - 10000000s for Ads
    '''  - 20000000s for Jingles
    '''  - 30000000s for Station IDs
    '''  - 40000000s for Dumps
    ''' </remarks>
    <Description("Automatically assign from the Item Type")> AutoFromItemType
End Enum
End Namespace
