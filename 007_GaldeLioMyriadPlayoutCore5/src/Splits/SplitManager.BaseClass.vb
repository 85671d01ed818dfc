Imports GaldeLio.MyriadPlayoutCore5.Connections

Namespace Splits

Partial Public Class SplitManager
    Inherits MyriadConnectionBase

End Class

End Namespace
