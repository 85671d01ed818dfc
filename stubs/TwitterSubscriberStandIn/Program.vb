' Stand-in for a program that subscribes to Twitter Capture's feeds. Mono's WinForms carries
' window messages only within one process, so this starts Twitter Capture (through its own entry
' point, the My application model) in this process, on the same thread, beside SubscriberForm.
Module Program

    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim Subscriber As New SubscriberForm
        Subscriber.Show()
        GetType(GaldeLio.TwitterCapture.CTwitterPoll).Assembly.EntryPoint.Invoke(Nothing, New Object() {args})
    End Sub

End Module
