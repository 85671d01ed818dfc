Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' A played log item waiting in the QAE's mark-done queue to be written back to the log
''' </summary>
Public Class QAE_MARK_ITEM_DONE
    Public logItem As LogItem
End Class
