' Builds the XAML-defined item view, inheriting all view properties from MediaItemViewBase.
Imports GaldeLio.MyriadMediaEngineCore5

Public Class MediaItemStandardView
    Inherits MediaItemViewBase

#Region "Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

End Class
