Namespace News.Stories
''' <summary>
''' A news story as INewsDatabase reads and writes it.
''' </summary>
Public Class Story
End Class

''' <summary>
''' A story as listed by a story search.
''' </summary>
Public Class StoryInfo
End Class

''' <summary>
''' What a story or bulletin search looks for.
''' </summary>
Public Class SearchStoriesParams
End Class

''' <summary>
''' What a search of the stories' edit history looks for.
''' </summary>
Public Class SearchNewsEditHistoryParams
End Class
End Namespace
