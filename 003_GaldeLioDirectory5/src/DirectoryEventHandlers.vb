' Handlers of the DirectoryDatabase events.

Public Delegate Sub DirectoryOpenedEventHandler(sender As Object, e As EventArgs)
Public Delegate Sub DirectoryClosedEventHandler(sender As Object, e As EventArgs)
Public Delegate Sub ContactLoginEventHandler(sender As Object, e As EventArgs)
''' <summary>
''' Unlike the plain EventArgs of ContactLogin, this request handler takes a
''' DirectoryOperationEventArgs, so each subscriber gets that argument object from whoever raises
''' the event.
''' </summary>
Public Delegate Sub ContactRequestLoginEventHandler(sender As Object, e As DirectoryOperationEventArgs)
Public Delegate Sub ContactLogoutEventHandler(sender As Object, e As EventArgs)
''' <summary>
''' The logout request pairs with ContactLogout in the same way the login request pairs with
''' ContactLogin: the request carries DirectoryOperationEventArgs, and the plain event carries
''' EventArgs.
''' </summary>
Public Delegate Sub ContactRequestLogoutEventHandler(sender As Object, e As DirectoryOperationEventArgs)
Public Delegate Sub ContactSavedEventHandler(sender As Object, e As EventArgs)
Public Delegate Sub ContactDeletedEventHandler(sender As Object, e As DirectoryEventArgs)
Public Delegate Sub ContactCategoriesChangedEventHandler(sender As Object, e As EventArgs)
Public Delegate Sub SecurityGroupsChangedEventHandler(sender As Object, e As EventArgs)
