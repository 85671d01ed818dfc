Imports System.Windows
Imports System.Windows.Interop

Namespace Common5

''' <summary>
''' Asks the user for a folder (the Windows folder browser, over the owner window).
''' </summary>
Public NotInheritable Class BrowseForFolder

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The folder chosen, starting at initialPath when it exists; "" when the user cancelled.
    ''' </summary>
    Public Shared Function ShowDialog(owner As Window, title As String, initialPath As String) As String
        Using dialog As New System.Windows.Forms.FolderBrowserDialog With {.Description = title, .ShowNewFolderButton = True}
            If Not String.IsNullOrWhiteSpace(initialPath) AndAlso IO.Directory.Exists(initialPath) Then dialog.SelectedPath = initialPath
            Dim result As System.Windows.Forms.DialogResult
            If owner IsNot Nothing Then
                result = dialog.ShowDialog(New OwnerWindow(New WindowInteropHelper(owner).Handle))
            Else
                result = dialog.ShowDialog()
            End If
            If result <> System.Windows.Forms.DialogResult.OK Then Return ""
            Return dialog.SelectedPath
        End Using
    End Function

    ''' <summary>A WPF window's handle as the owner of a Windows Forms dialog.</summary>
    Private NotInheritable Class OwnerWindow
        Implements System.Windows.Forms.IWin32Window

        Public Sub New(handle As IntPtr)
            Me.Handle = handle
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
    End Class

End Class

End Namespace
