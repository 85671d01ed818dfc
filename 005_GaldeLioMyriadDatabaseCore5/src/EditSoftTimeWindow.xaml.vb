' A modal dialog for editing a time of day and an early duration held in an
' EditSoftTimeWindowParams object. The shared Show turns both TimeSpans into Date values based at
' Date.MinValue and builds the window on the application dispatcher. It shows the window modally
' and writes the TimeOfDay parts back into the params only when the dialog returns True.
' SelectedTime, SelectedHour and SelectedDateTime are kept in step: each setter writes the other
' backing fields directly and raises their change notifications, so the setters never call one
' another. Loaded and Unloaded attach and detach a SelectionChanged handler on the time control's
' list template part.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports GaldeLio.Common5.Metrics
Imports Xceed.Wpf.Toolkit

Partial Public Class EditSoftTimeWindow
 Implements INotifyPropertyChanged

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me,New PropertyChangedEventArgs(propName))
  End Sub

  ''' <summary>
  ''' Mutable carrier passed into Show; on a confirmed dialog its two fields are overwritten in
  ''' place.
  ''' </summary>
  Public Class EditSoftTimeWindowParams
   Public SelectedTime As TimeSpan
   Public EarlyDuration As TimeSpan
  End Class

  Private ReadOnly _WindowWatcher As WindowWatcher = New WindowWatcher(Me)

#Region "Dependency Properties"
#Region "Using CodeSnippet"

  Private _DialogTitle As String = ""
  Public Overloads Property DialogTitle As String
   Get
    Return _DialogTitle
   End Get
   Set(value As String)
    ' If the backing field is Nothing, any assignment stores the value and notifies, even an equal
    ' one.
    If _DialogTitle Is Nothing OrElse Not _DialogTitle.Equals(value) Then
     _DialogTitle=value
     Me.NotifyPropertyChanged("DialogTitle")
    End If
   End Set
  End Property

  Private _PromptText As String = "Edit Soft Time"
  Public Property PromptText As String
   Get
    Return _PromptText
   End Get
   Set(value As String)
    If _PromptText Is Nothing OrElse Not _PromptText.Equals(value) Then
     _PromptText=value
     Me.NotifyPropertyChanged("PromptText")
     ' HasPromptText is computed from _PromptText, so it needs its own notification whenever the
     ' prompt changes.
     Me.NotifyPropertyChanged("HasPromptText")
    End If
   End Set
  End Property
  Public ReadOnly Property HasPromptText As Boolean
   Get
    Return Not String.IsNullOrWhiteSpace(_PromptText)
   End Get
  End Property

  Private _SelectedTime As Date
  Public Property SelectedTime As Date
   Get
    Return _SelectedTime
   End Get
   Set(value As Date)
    If Not _SelectedTime.Equals(value) Then
     _SelectedTime=value
     Me.NotifyPropertyChanged("SelectedTime")
     ' Keeps only the time of day on day zero, so a value at 14:30 on any date becomes 14:30 on
     ' Date.MinValue.
     _SelectedDateTime=Date.MinValue.AddTicks(_SelectedTime.TimeOfDay.Ticks)
     Me.NotifyPropertyChanged("SelectedDateTime")
     _SelectedHour=_SelectedTime.Hour
     Me.NotifyPropertyChanged("SelectedHour")
    End If
   End Set
  End Property

  Private _SelectedHour As Integer
  Public Property SelectedHour As Integer
   Get
    Return _SelectedHour
   End Get
   Set(value As Integer)
    If Not _SelectedHour.Equals(value) Then
     _SelectedHour=value
     Me.NotifyPropertyChanged("SelectedHour")

     ' When Parameters is set, the current minute is kept and seconds and fractions are dropped,
     ' so 09:45:30.250 with hour 14 becomes 14:45:00. Without Parameters the result is 14:00:00.
     Dim dv As Date = Date.MinValue.AddHours(value)
     If Not _Parameters Is Nothing Then
      _SelectedTime=dv.AddMinutes(_SelectedTime.Minute)
     Else
      _SelectedTime=dv
     End If
     Me.NotifyPropertyChanged("SelectedTime")

     _SelectedDateTime=Date.MinValue.AddTicks(_SelectedTime.TimeOfDay.Ticks)
     Me.NotifyPropertyChanged("SelectedDateTime")
    End If
   End Set
  End Property

  Private _SelectedDateTime As Date
  Public Property SelectedDateTime As Date
   Get
    Return _SelectedDateTime
   End Get
   Set(value As Date)
    If Not _SelectedDateTime.Equals(value) Then
     _SelectedDateTime=value
     Me.NotifyPropertyChanged("SelectedDateTime")

     _SelectedTime=value
     Me.NotifyPropertyChanged("SelectedTime")

     _SelectedHour=value.Hour
     Me.NotifyPropertyChanged("SelectedHour")
    End If
   End Set
  End Property

  Private _EarlyDurationDateTime As Date
  Public Property EarlyDurationDateTime As Date
   Get
    Return _EarlyDurationDateTime
   End Get
   Set(value As Date)
    If Not _EarlyDurationDateTime.Equals(value) Then
     _EarlyDurationDateTime=value
     Me.NotifyPropertyChanged("EarlyDurationDateTime")
    End If
   End Set
  End Property

  Private _Parameters As EditSoftTimeWindowParams
  Public Property Parameters As EditSoftTimeWindowParams
   Get
    Return _Parameters
   End Get
   Set(value As EditSoftTimeWindowParams)
    ' EditSoftTimeWindowParams does not override Equals, so this compares references.
    If _Parameters Is Nothing OrElse Not _Parameters.Equals(value) Then
     _Parameters=value
     Me.NotifyPropertyChanged("Parameters")
    End If
   End Set
  End Property
#End Region
#End Region

  Public Shared Function Show(params As EditSoftTimeWindowParams, Optional promptText As String = "", Optional dialogTitle As String="Edit Soft Time") As Boolean
   Return Show(Nothing,params,promptText,dialogTitle)
  End Function

  Public Shared Function Show(centerOverElement As FrameworkElement, params As EditSoftTimeWindowParams, Optional promptText As String = "", Optional dialogTitle As String="Edit Soft Time") As Boolean

   If params Is Nothing Then
    Return False
   End If

   ' Date.MinValue.Add throws for a negative span. A span over one day moves the date, and only
   ' TimeOfDay is copied back, so 26 hours comes back as 2 hours.
   Dim selectedTime As New Date(Date.MinValue.Add(params.SelectedTime).Ticks)
   Dim earlyDuration As New Date(Date.MinValue.Add(params.EarlyDuration).Ticks)

   ' Invoke runs the dialog on the UI thread and hands its Boolean back, so Show can be called
   ' from other threads. The params are updated afterwards on the calling thread.
   If Application.Current.Dispatcher.Invoke(Function()
                                             Dim wnd As New EditSoftTimeWindow
                                             Dim isSuccess As Boolean = False

                                             Using New HelperWpf.WindowCenterer(wnd,centerOverElement)
                                              With wnd
                                               ' adjust time control to not show date portion of the date/time
                                               With .TimeControl
                                                .Format = DateTimeFormat.Custom
                                                ' Drops the date and adds milliseconds to the
                                                ' culture's long time pattern.
                                                .FormatString = CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern & ".fff"
                                               End With
                                               If promptText>"" Then
                                                .PromptText=promptText
                                               End If
                                               ' This setter also fills SelectedTime and
                                               ' SelectedHour. Parameters is still Nothing at this
                                               ' point and is assigned only afterwards.
                                               .SelectedDateTime=selectedTime
                                               .EarlyDurationDateTime=earlyDuration
                                               .DialogTitle=dialogTitle
                                               .Parameters=params
                                               .Topmost=True
                                               .ShowDialog()
                                               ' DialogResult is nullable, and a null result counts
                                               ' as not confirmed here, just like False.
                                               If .DialogResult Then
                                                selectedTime=.SelectedDateTime
                                                earlyDuration=.EarlyDurationDateTime
                                                isSuccess=True
                                               End If
                                              End With
                                             End Using

                                             ' Runs after ShowDialog has returned, whether the
                                             ' dialog was confirmed or not.
                                             wnd.Close()
                                             Return isSuccess
                                            End Function) Then
    params.SelectedTime=selectedTime.TimeOfDay
    params.EarlyDuration=earlyDuration.TimeOfDay
    Return True
   Else
    Return False
   End If

  End Function

#Region "Standard functionality"

  Private Sub OkButton_Click(sender As Object,e As RoutedEventArgs) _
   Handles OkButton.Click

   _WindowWatcher.UserClickedOk()

   ' Setting DialogResult on a window shown with ShowDialog closes it and makes ShowDialog return
   ' True.
   DialogResult=True
  End Sub

  Private Sub CancelButton_Click(sender As Object,e As RoutedEventArgs) _
   Handles CancelButton.Click

   ' DialogResult is not set here, so Show treats the result as not confirmed.
   _WindowWatcher.UserClickedCancel()
  End Sub

#End Region

  Private Sub EditSoftTimeWindow_Loaded(sender As Object,e As RoutedEventArgs) _
   Handles Me.Loaded

   ' Makes bindings and formatting in the window follow the current thread culture instead of the
   ' default XAML language.
   Language=Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

   ' The control template is applied by the time Loaded fires, so FindName can locate the template
   ' part here.
   Dim timeListItems As ListBox = DirectCast(TimeControl.Template.FindName("PART_TimeListItems",TimeControl),ListBox)
   AddHandler timeListItems.SelectionChanged,AddressOf TimeListSelectionChanged
  End Sub

  Private Sub TimeListSelectionChanged(sender As Object,e As SelectionChangedEventArgs)
   ' this is necessary due to a bug in the time control where just scrolling the time list could alter the value even in ReadOnly mode
   Dim selectedItem As TimeItem = DirectCast(DirectCast(sender,ListBox).SelectedItem,TimeItem)
   If selectedItem Is Nothing Then Return
   ' Rebuilds the value from the date part of SelectedDateTime plus the item's time. Normally that
   ' date is Date.MinValue, so an item of 10:15 gives 10:15 on day zero.
   TimeControl.Value=SelectedDateTime.Date+(selectedItem.Time)
  End Sub

  Private Sub EditSoftTimeWindow_Unloaded(sender As Object,e As RoutedEventArgs) _
   Handles Me.Unloaded

   Dim timeListItems As ListBox = DirectCast(TimeControl.Template.FindName("PART_TimeListItems",TimeControl),ListBox)
   ' Detaches the same delegate that Loaded attached, so the template list does not keep the
   ' window referenced.
   RemoveHandler timeListItems.SelectionChanged,AddressOf TimeListSelectionChanged
  End Sub

End Class
