Imports System.ComponentModel
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports GaldeLio.Common5

''' <summary>This class provides basic functionality to implementers for services that have subscribers that can be notified of events and changes
''' through callbacks.  This class only defines the access to the subscriber callback objects, the details of the type and implementation are left
''' to the derived class.</summary>
Public MustInherit Class ServiceSubscriberBase : Implements INotifyPropertyChanged

#Region " Data Elements "
  ''' <summary>The time we last heard from this client</summary>
  Private _LastCommunicationTime As DateTime
  ''' <summary>Human Recognizable Description</summary>
  Private _Description As String
  ''' <summary>some unique reference about the connection</summary>
  Private _ConnectionReference As String
  ''' <summary>The IP4 Address for the connection</summary>
  Private _ClientIpAddress As String
  ''' <summary>The service callback channel for communications from this service to the clients</summary>
  Private _SubscriberCallback As Object
#End Region

#Region " Constructors "

  Protected Sub New()
  End Sub

#End Region

#Region " Properties "

  ''' <summary>The time we last heard from this client</summary>
  Public Property LastCommunicationTime As DateTime
    Get
      Return _LastCommunicationTime
    End Get
    Set
      ' DateTime.Equals compares ticks only, so the same instant with a different Kind counts as
      ' unchanged and raises no notification.
      If Not _LastCommunicationTime.Equals(value) Then
        _LastCommunicationTime = value
        Me.NotifyPropertyChanged("LastCommunicationTime")
      End If
    End Set
  End Property

  ''' <summary>Human Recognizable Description</summary>
  Public Property Description As String
    Get
      Return _Description
    End Get
    Protected Set
      ' The guard only compares once a value exists, so setting Nothing over Nothing still
      ' raises the notification. The other string setters in these files follow the same rule.
      If _Description Is Nothing OrElse Not _Description.Equals(value) Then
        _Description = value
        Me.NotifyPropertyChanged("Description")
      End If
    End Set
  End Property

  ''' <summary>some unique reference about the connection</summary>
  Public Property ConnectionReference As String
    Get
      Return _ConnectionReference
    End Get
    Protected Set
      If _ConnectionReference Is Nothing OrElse Not _ConnectionReference.Equals(value) Then
        _ConnectionReference = value
        Me.NotifyPropertyChanged("ConnectionReference")
      End If
    End Set
  End Property

  ''' <summary>The IP4 Address for the connection</summary>
  Public Property ClientIpAddress As String
    Get
      Return _ClientIpAddress
    End Get
    Set
      If _ClientIpAddress Is Nothing OrElse Not _ClientIpAddress.Equals(value) Then
        _ClientIpAddress = value
        Me.NotifyPropertyChanged("ClientIpAddress")
      End If
    End Set
  End Property

  ''' <summary>Does the basic work of filling the base class properties with data from the OperationContext parameter.</summary>
  ''' <param name="context">The OperationContext for this Subscriber</param>
  ''' <remarks>Will throw an InvalidOperationException if this Subscriber is not a Callback</remarks>
  Protected Sub FillFromOperationContext(Of T)(context As OperationContext)
    ' GetCallbackChannel throws InvalidOperationException when the contract has no callback, so
    ' for such a subscriber nothing after this line runs and no address is recorded.
    Me.SubscriberCallback = context.GetCallbackChannel(Of T)()
    ' Assigning the WithEvents field attaches the Closed and Faulted handlers below to this
    ' channel and detaches them from any earlier one. The callback object must also be an
    ' ICommunicationObject.
    Me._CallbackIComm = Me.SubscriberCallback
    Dim mp As RemoteEndpointMessageProperty = context.IncomingMessageProperties(RemoteEndpointMessageProperty.Name)
    ' Stored as the text form of whatever address the transport reports for the remote endpoint.
    Me.ClientIpAddress = mp.Address.ToString()
  End Sub

  ''' <summary>Am I an IEventSubscriber</summary>
  Protected Property SubscriberCallback As Object
    Get
      Return _SubscriberCallback
    End Get
    Private Set
      ' Replacing the callback here does not rewire the Closed and Faulted handlers. Only
      ' assigning _CallbackIComm does that.
      If _SubscriberCallback Is Nothing OrElse Not _SubscriberCallback.Equals(value) Then
        _SubscriberCallback = value
        Me.NotifyPropertyChanged("SubscriberCallback")
      End If
    End Set
  End Property

  ''' <summary>The Callback Communication Object</summary>
  Private WithEvents _CallbackIComm As ICommunicationObject

  ''' <summary>The Callback Communication Object</summary>
  Public ReadOnly Property CallbackIComm As ICommunicationObject
    Get
      Return _CallbackIComm
    End Get
  End Property

#End Region

#Region " Methods "

  ''' <summary>Updates the internal status for the time when this subscriber has communicated with the server.</summary>
  Public Sub HasCommunicated()

    ' Now is local time, so LastCommunicationTime holds local time, not UTC. Compare it against
    ' local clocks.
    Me.LastCommunicationTime = Now

  End Sub

#Region " Callback event handlers...used for WCF callbacks "

  ''' <summary>When the Callback Communication Object goes to a closed state</summary>
  ''' <param name="sender">The Callback Communication Object</param>
  ''' <param name="e">The event values</param>
  Public Event CallbackClosedEvent(ByVal sender As Object, ByVal e As EventArgs)
  ''' <summary>When the callback communication goes into a closed state, notify server</summary>
  Private Sub _Callback_Closed(ByVal sender As Object,
                               ByVal e As System.EventArgs) Handles _CallbackIComm.Closed
    ' Sender is the channel, not this subscriber. A handler that needs the subscriber must keep
    ' its own reference to it.
    RaiseEvent CallbackClosedEvent(sender, e)
  End Sub

  ''' <summary>When the Callback Communication Object goes to a faulted state</summary>
  ''' <param name="sender">The Callback Communication Object</param>
  ''' <param name="e">The event values</param>
  Public Event CallbackFaultedEvent(ByVal sender As Object, ByVal e As EventArgs)
  ''' <summary>When the callback communication goes into a faulted state, notify server</summary>
  Private Sub _Callback_Faulted(ByVal sender As Object,
                                ByVal e As System.EventArgs) Handles _CallbackIComm.Faulted
    ' As with Closed, sender is the channel. A faulted WCF channel cannot be opened or used
    ' again.
    RaiseEvent CallbackFaultedEvent(sender, e)
  End Sub

#End Region

#End Region

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)

    ' Raised synchronously on whatever thread sets the property.
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))

  End Sub

End Class
