Imports System.Runtime.Serialization

''' <summary>
''' The items the QAE has moved off air that are still playing out (fading or finishing). They
''' are removed once they report Completed.
''' </summary>
<DataContract(Name:="completingQaeItems")>
Public Class CompletingQaeItems
    Inherits QaeItems
End Class
