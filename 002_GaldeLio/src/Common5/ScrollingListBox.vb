Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows.Controls


Namespace Common5

    ''' \brief scrolling listbox, see: https://stackoverflow.com/questions/5152125/wpf-datagrid-when-added-to-automatically-scroll-down
    Public Class ScrollingListBox
        Inherits ListBox


        ''' \en
        '''  \brief Overridden method invoked when ItemsController.Items property has changed
        '''  \param e A description of the event data
        ''' \_en
        Protected Overrides Sub OnItemsChanged(ByVal e As NotifyCollectionChangedEventArgs)

            ' NewItems is Nothing for removals and resets, so only additions scroll the list.
            If (e.NewItems IsNot Nothing) Then
                Dim li As Int32 = e.NewItems.Count

                'Define the correct position to scroll to
                If li > 0 Then
                    ' Scroll to the last added item so a multi-item add ends showing the newest.
                    ScrollIntoView(e.NewItems(li - 1))
                End If

            End If

            'Call the base class method
            MyBase.OnItemsChanged(e)

        End Sub

    End Class

End Namespace
