' Defines the base for reports whose subclasses supply whether run dates apply and the actual
' report-building work. CreateReportWorkAsync wraps that work: it builds property and metric
' dictionaries, lets the subclass fill the results list and add entries, then records one
' CreateReport event with the outcome and row count. TitlePrefix changes cascade into
' DisplayTitle, and both raise PropertyChanged only when the value actually differs.
Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics

Namespace Reports
Public MustInherit Class ReportBase
    Implements INotifyPropertyChanged

    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Protected _MetricWatcher As New ObjectWatcher(Me)

    Public MustOverride ReadOnly Property UsesRunDates As Boolean

    Public Overridable Property TitlePrefix As String
        Set(value As String)
            ' The Nothing check keeps Equals from being called on a null field, and an unchanged
            ' value raises no notification and no title rebuild.
            If _TitlePrefix Is Nothing OrElse Not _TitlePrefix.Equals(value) Then
                _TitlePrefix = value
                NotifyPropertyChanged("TitlePrefix")
                UpdateDisplayTitle()
            End If
        End Set
        Get
            Return _TitlePrefix
        End Get
    End Property
    Private _TitlePrefix As String
    ''' <summary>
    ''' StartDateUtc and EndDateUtc are plain properties, so changing them does not refresh the
    ''' title; call this after setting them.
    ''' </summary>
    Public Sub UpdateDisplayTitle()
        If UsesRunDates Then
            DisplayTitle = TitlePrefix & String.Format(" {0} to {1}", StartDateUtc.ToLocalTime.ToString("f"), EndDateUtc.ToLocalTime.ToString("f"))
        Else
            DisplayTitle = TitlePrefix
        End If
    End Sub

    Public Property DisplayTitle As String
        Set(value As String)
            If _DisplayTitle Is Nothing OrElse Not _DisplayTitle.Equals(value) Then
                _DisplayTitle = value
                NotifyPropertyChanged("DisplayTitle")
            End If
        End Set
        Get
            Return _DisplayTitle
        End Get
    End Property
    Private _DisplayTitle As String
    Public Property EndDateUtc As Date
    Public Property NotesText As String = ""
    Public Property SilentMode As Boolean
    Public Property StartDateUtc As Date

    Public Overridable ReadOnly Property ShowGroupBy As Boolean = True
    Public Overridable ReadOnly Property ShowAlternatingRowColors As Boolean = False

    Protected MustOverride Function DoCreateReportWorkAsync(results As IList(Of ReportItem), progress As ProgressClass, props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double), ct As CancellationToken) As Task(Of Boolean)
    Public Async Function CreateReportWorkAsync(results As IList(Of ReportItem), progress As ProgressClass, ct As CancellationToken) As Task(Of Boolean)
        ' A null list returns False before any work runs or any event is tracked.
        If results Is Nothing Then Return False

        Dim props As New Dictionary(Of String, String)
        Dim metrics As New Dictionary(Of String, Double)
        ' Partial hours round up: a 90-minute span gives 1.5 hours, which is stored as 2.
        If UsesRunDates Then metrics("NumberHours") = Math.Ceiling((EndDateUtc - StartDateUtc).TotalHours)

        Dim didit = Await DoCreateReportWorkAsync(results, progress, props, metrics, ct)

        ' These keys are written after the subclass runs, so they overwrite any same-named entries
        ' it added.
        props("Result") = didit.ToString
        metrics("Count") = results.Count
        _MetricWatcher.TrackEvent("CreateReport", props, metrics)

        Return didit
    End Function
End Class
End Namespace
