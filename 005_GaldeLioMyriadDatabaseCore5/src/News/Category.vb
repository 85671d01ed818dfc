Namespace News
''' <summary>
''' An entry of the news database's story categories, story priorities, bulletin categories and
''' destinations lists (see INewsDatabase and NewsDatabaseSettings).
''' </summary>
Public Class Category
End Class

''' <summary>
''' One entry of a story's or bulletin's edit history (see INewsDatabase).
''' </summary>
Public Class EditHistoryItem
End Class
End Namespace
