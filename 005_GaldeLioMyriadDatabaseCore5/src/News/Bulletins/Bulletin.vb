Namespace News.Bulletins
''' <summary>
''' A news bulletin as INewsDatabase reads and writes it.
''' </summary>
Public Class Bulletin
End Class

''' <summary>
''' A bulletin as listed by a bulletin search.
''' </summary>
Public Class BulletinInfo
End Class
End Namespace
