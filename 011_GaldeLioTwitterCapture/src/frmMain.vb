' Runs as a tray-resident relay that receives Twitter feed subscriptions from other windows
' through WM_COPYDATA messages and posts each new tweet back to the subscribing window the same
' way. At load it starts a one-shot authorisation timer, and only after Authorise succeeds is the
' poll timer enabled. Subscriptions live in _TwitterFeeds, keyed by screen name plus window
' handle, and every add or remove recalculates the poll interval from the feed count and a
' registry request limit. Each poll tick drops feeds whose window has gone and then walks the list
' with a pause between feeds, advancing each feed's last tweet ID only after a tweet has been
' delivered.
Option Explicit On
Option Strict On

Imports System.Threading
Imports LinqToTwitter
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Security.Cryptography

Public Class frmMain
    ''' <summary>
    ''' Windows message number used both to receive subscription commands in WndProc and to send
    ''' tweets in SendStringToWindow.
    ''' </summary>
    Private Const WM_COPYDATA As Integer = &H4A
    ''' <summary>
    ''' Sent as the Reference field of every outgoing tweet message.
    ''' </summary>
    Private Const TWITTER_POLL_REF As Integer = 1
    ''' <summary>
    ''' Per-user registry key that holds the ShowBalloonTip flag read and written by ShowBalloon.
    ''' </summary>
    Private Const TWITTER_ACCESS_REG As String = "SOFTWARE\GaldeLio\Myriad News v4.5\Capture\Twitter"

    ''' <summary>
    ''' Status bar texts: Ready when authorised with no feeds, Waiting between polls, Checking
    ''' during a poll, plus the two authorisation states.
    ''' </summary>
    Private Const TEXT_NOFEEDS As String = "Ready"
    Private Const TEXT_IDLE As String = "Waiting..."
    Private Const TEXT_CHECK As String = "Checking..."
    Private Const TEXT_AUTH As String = "Authenticating..."
    Private Const TEXT_AUTHFAIL As String = "Authentication failure"

    ''' <summary>
    ''' Each entry pairs a screen name with the window handle to notify and the highest tweet ID
    ''' delivered so far; the same name may appear once per window.
    ''' </summary>
    Private _TwitterFeeds As List(Of CTwitterPoll)
    Private _Twitter As CTwitter

    ''' <summary>
    ''' Set only by Authorise; tmrPoll_Tick does nothing while it is False.
    ''' </summary>
    Private _Authorised As Boolean = False
    ''' <summary>
    ''' Guards against overlapping polls, because the poll awaits between feeds and the timer, a new
    ''' feed or the menu can fire another tick meanwhile.
    ''' </summary>
    Private _IsPolling As Boolean = False
    ''' <summary>
    ''' Raised for the length of Authorise so that a running poll stops at its next feed.
    ''' </summary>
    Private _RequestingAuth As Boolean = False

    ''' <summary>
    ''' Managed copy of the Win32 COPYDATASTRUCT; the field order and types must match the native
    ''' layout for PtrToStructure and StructureToPtr to read and write it correctly.
    ''' </summary>
    Private Structure COPYDATASTRUCT
        Public dwData As IntPtr     ' Type of data
        Public cbData As Integer    ' Length of data sent
        Public lpData As IntPtr     ' See MSDN  
    End Structure

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        BRDebug.Append("Start Closing Main Window", DebugMode.Normal, DebugIndent.Indent)

        ' Only a user-initiated close asks for confirmation; shutdown or Application.Exit closes
        ' pass straight through.
        If e.CloseReason = CloseReason.UserClosing Then
            If MsgBox("Are you sure you wish to quit this application ?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                BRDebug.Append("Exiting application", DebugMode.Normal, DebugIndent.Outdent)
                Application.Exit()
            Else
                BRDebug.Append("User cancelled", DebugMode.Normal, DebugIndent.None)
                e.Cancel = True
            End If
        End If

        BRDebug.Append("Finish Closing Main Window", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim objCommandLine As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
        Dim DebugOn As Boolean = False
        Dim sbCommandline As New System.Text.StringBuilder("")
        Dim nCount As Integer

        For nCount = 0 To objCommandLine.Count - 1
            sbCommandline.Append(objCommandLine(nCount) + " ")
            ' Debug logging is enabled only by an exact, case-sensitive /DEBUG argument.
            If objCommandLine(nCount) = "/DEBUG" Then
                DebugOn = True
            End If
        Next

        ' Keeps this window's handle in a hidden menu item as text.
        mnuHWND.Text = CStr(CInt(Me.Handle))
        mnuHWND.Visible = False
        InitDebug("", Nothing, CType(DebugOn, DebugMode))
        BRDebug.Append("App started, command line : " + sbCommandline.ToString, DebugMode.Normal, DebugIndent.None)
        notMain.Text = My.Application.Info.Title

        Dim MyMenu As New ContextMenu()
        MyMenu.MenuItems.Add(New MenuItem("Open " + My.Application.Info.Title, AddressOf OpenWindow))
        MyMenu.MenuItems.Add(New MenuItem("Exit", AddressOf CloseApplication))
        notMain.ContextMenu = MyMenu

        ' These menus stay disabled until Authorise has run once, successful or not.
        mnuExit.Enabled = False
        mnuAuthorise.Enabled = False
        mnuClearLog.Enabled = False

        _Twitter = New CTwitter
        _TwitterFeeds = New List(Of CTwitterPoll)

        ' Authorisation is deferred to the first timer tick, so the form finishes loading before
        ' the possibly slow Authorise call runs.
        tmrAuthorise.Enabled = True
    End Sub

    ''' <summary>
    ''' Blocks on _Twitter.Authorise, then on success hides the form to the tray and starts polling;
    ''' on failure tmrPoll stays off, and the menus are enabled in both cases so the user can retry.
    ''' </summary>
    Private Function Authorise(Optional ByVal reAuthorise As Boolean = False) As Boolean
        BRDebug.Append("Start tmrAuthorise_Tick", DebugMode.Normal, DebugIndent.Indent)

        _RequestingAuth = True
        ' Turns the timer into a one-shot: tmrAuthorise only starts the first attempt, and later
        ' attempts come from the menus.
        tmrAuthorise.Enabled = False
        lblStatusPanel.Text = TEXT_AUTH
        sbStatus.Refresh()

        ' reAuthorise is passed through unchanged; mnuResetCredentials_Click passes True after
        ' clearing stored credentials.
        _Authorised = _Twitter.Authorise(reAuthorise)

        If _Authorised Then
            lblStatusPanel.Text = TEXT_NOFEEDS
            ' Minimising alone does not hide the form here, so the Resize handler is called
            ' directly to move it to the tray.
            Me.WindowState = FormWindowState.Minimized
            frmMain_Resize(Me, New EventArgs)
            ShowBalloon()

            tmrPoll.Enabled = True
        Else
            lblStatusPanel.Text = TEXT_AUTHFAIL
        End If

        mnuExit.Enabled = True
        mnuAuthorise.Enabled = True
        mnuClearLog.Enabled = True

        BRDebug.Append("Finish tmrAuthorise_Tick", DebugMode.Normal, DebugIndent.Outdent)

        _RequestingAuth = False

        Return _Authorised
    End Function

    ''' <summary>
    ''' A minimised form is hidden, and the tray icon is shown exactly when the form is not visible,
    ''' so the app is always reachable from one or the other.
    ''' </summary>
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Visible = False
        End If

        notMain.Visible = Not Me.Visible
    End Sub

    Private Sub notMain_BalloonTipClicked(sender As Object, e As EventArgs) Handles notMain.BalloonTipClicked
        RestoreWindow()
    End Sub

    ''' <summary>
    ''' Reached from the File menu and, through CloseApplication, from the tray menu; the tray icon
    ''' is disposed first so it does not linger after exit.
    ''' </summary>
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        If MsgBox("Are you sure you wish to quit this application ?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            notMain.Visible = False
            notMain.Dispose()
            Application.Exit()
        End If
    End Sub

    Private Sub mnuClearLog_Click(sender As Object, e As EventArgs) Handles mnuClearLog.Click
        lstLog.Items.Clear()
    End Sub

    ''' <summary>
    ''' Handles subscription commands sent by other windows; every message, including WM_COPYDATA,
    ''' still goes on to the base procedure.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case WM_COPYDATA
                Dim strReceivedData As String
                Dim Action As String
                Dim NotifyHWND As String
                Dim ScreenName As String
                Dim LastTweetID As String

                BRDebug.Append("Start copy data messsage received", DebugMode.Normal, DebugIndent.Indent)

                BRDebug.Append("Getting lparam", DebugMode.Normal, DebugIndent.None)
                ' LParam points to a COPYDATASTRUCT in the sender's message, valid only while this
                ' call runs.
                Dim cds As COPYDATASTRUCT = CType(Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
                BRDebug.Append("Getting data", DebugMode.Normal, DebugIndent.None)

                ' cbData is the byte count, so the text is read as exactly that many ANSI
                ' characters, with no terminator needed.
                strReceivedData = Marshal.PtrToStringAnsi(cds.lpData, cds.cbData)

                BRDebug.Append("Got data : " + strReceivedData, DebugMode.Normal, DebugIndent.None)
                ' Each field is pulled from the received text by name; a field that is absent
                ' feeds straight into the Select and the Val conversions below.
                Action = GetStringSection2(strReceivedData, "Action", "=", False, " ", True)
                NotifyHWND = GetStringSection2(strReceivedData, "NotifyHWND", "=", False, " ", True)
                ScreenName = GetStringSection2(strReceivedData, "ScreenName", "=", False, " ", True)
                LastTweetID = GetStringSection2(strReceivedData, "LastTweetID", "=", False, " ", True)

                ' Matched case-insensitively; an unknown Action is ignored. NotifyHWND goes
                ' through Val, so a non-numeric handle becomes 0.
                Select Case Action.ToUpper
                    Case "ADDFEED"
                        AddTwitterFeed(ScreenName, CInt(Val(NotifyHWND)), LastTweetID)

                    Case "REMOVEFEED"
                        RemoveTwitterFeed(ScreenName, CInt(Val(NotifyHWND)))

                    Case "CLEARALL"
                        ClearAll(NotifyHWND)
                End Select

                BRDebug.Append("Finish copy data messsage received", DebugMode.Normal, DebugIndent.Outdent)
        End Select

        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Removes every feed registered by the given window, walking backwards because
    ''' RemoveTwitterFeed deletes from the same list and would shift later indices.
    ''' </summary>
    Private Sub ClearAll(HWND As String)
        BRDebug.Append("Start ClearAll", DebugMode.Normal, DebugIndent.Indent)

        Dim nCount As Long

        For nCount = _TwitterFeeds.Count - 1 To 0 Step -1
            If _TwitterFeeds(CInt(nCount)).NotifyHWND = CDbl(HWND) Then
                RemoveTwitterFeed(_TwitterFeeds(CInt(nCount)).ScreenName, _TwitterFeeds(CInt(nCount)).NotifyHWND)
            End If
        Next

        BRDebug.Append("Finish ClearAll", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Spreads the allowed requests per 15 minutes across the feeds. Example: 150 requests and 10
    ''' feeds gives 15 per feed, 900000 / 15 = 60000 ms; 3 feeds gives 18000 ms, raised to the 60000
    ''' ms floor; 300 feeds gives 1800000 ms.
    ''' </summary>
    Private Function GetTimerDelay(NumFeeds As Integer, MaxRequests As Integer) As Integer
        Dim requestInterval As Double
        Dim NewDelay As Double

        BRDebug.Append("Start GetTimerDelay, NumFeeds=" + NumFeeds.ToString + ",MaxRequests=" + MaxRequests.ToString, DebugMode.Normal, DebugIndent.Indent)

        ' No feeds or no request allowance falls back to a five-minute interval.
        If NumFeeds = 0 Or MaxRequests = 0 Then
            NewDelay = (5 * 60 * 1000)
        Else
            On Error Resume Next

            requestInterval = MaxRequests / NumFeeds  'get the number of feeds and number of request to use without exceeding rate limit
            NewDelay = (15 * 60 * 1000) / requestInterval  'work out how many milliseconds between the requests
            NewDelay = Math.Max(60 * 1000, NewDelay)  'never respond less that every sixty seconds
            ' Any runtime error in the division falls back to the five-minute default as well.
            If Err.Number <> 0 Then
                NewDelay = (5 * 60 * 1000)
            End If
        End If

        BRDebug.Append("Finish GetTimerDelay with delay of " + NewDelay.ToString, DebugMode.Normal, DebugIndent.Outdent)

        Return CInt(NewDelay)
    End Function

    ''' <summary>
    ''' Removes only the first entry whose screen name (ignoring case and any @) and window both
    ''' match, then refreshes the list and restarts the poll timer with the new interval.
    ''' </summary>
    Private Sub RemoveTwitterFeed(strScreenName As String, NotifyHWND As Integer)
        Dim nCount As Long

        BRDebug.Append("Start RemoveTwitterFeed - " + strScreenName, DebugMode.Normal, DebugIndent.Indent)

        ' Names are stored without @, so @Name and Name refer to the same feed.
        strScreenName = strScreenName.Replace("@", "")

        If strScreenName.Trim.Length = 0 Then
            BRDebug.Append("Finish RemoveTwitterFeed - no screen name", DebugMode.Normal, DebugIndent.None)
            Exit Sub
        End If

        For nCount = 0 To _TwitterFeeds.Count - 1
            If StrComp(strScreenName, _TwitterFeeds(CInt(nCount)).ScreenName, CompareMethod.Text) = 0 Then
                If _TwitterFeeds(CInt(nCount)).NotifyHWND = NotifyHWND Then
                    _TwitterFeeds.RemoveAt(CInt(nCount))
                    Exit For
                End If
            End If
        Next

        ListFeeds()

        BRDebug.Append("Getting timer delay", DebugMode.Normal, DebugIndent.None)

        ' The limit comes from HKLM with a default of 150; GetValue returns Nothing when the key
        ' is missing and the default when only the value is missing, and the If covers both.
        tmrPoll.Interval = GetTimerDelay(_TwitterFeeds.Count, CInt(Val(If(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GaldeLio\Myriad News v4.5\Capture\Twitter", "MaxTwitterRequestsPerQuarterHour", 150), 150))))

        ' Turning the timer off and on restarts its countdown from the new interval.
        tmrPoll.Enabled = False
        tmrPoll.Enabled = True

        BRDebug.Append("Finish RemoveTwitterFeed", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Adds a feed unless the same screen name and window pair already exists, then recalculates
    ''' the interval and polls immediately rather than waiting for the timer.
    ''' </summary>
    Private Sub AddTwitterFeed(strScreenName As String, NotifyHWND As Integer, LastTweetID As String)
        Dim nCount As Long
        Dim FeedFound As Boolean

        BRDebug.Append("Start AddTwitterFeed - ScreenName:" + strScreenName + ",LastTweetID:" + LastTweetID, DebugMode.Normal, DebugIndent.Indent)

        FeedFound = False

        strScreenName = strScreenName.Replace("@", "")

        If strScreenName.Trim.Length = 0 Then
            BRDebug.Append("Finish AddTwitterFeed - no screen name" + strScreenName, DebugMode.Normal, DebugIndent.Outdent)
            Exit Sub
        End If

        ' Duplicate check is per window: the same screen name from a different window gets its own
        ' entry and its own last-ID tracking.
        If _TwitterFeeds.Count > 0 Then
            For nCount = 0 To _TwitterFeeds.Count - 1
                If StrComp(strScreenName, _TwitterFeeds(CInt(nCount)).ScreenName, CompareMethod.Text) = 0 Then
                    If _TwitterFeeds(CInt(nCount)).NotifyHWND = NotifyHWND Then
                        FeedFound = True
                        Exit For
                    End If
                End If
            Next
        End If

        If FeedFound = False Then
            BRDebug.Append("Adding " + strScreenName + " to list", DebugMode.Normal, DebugIndent.None)

            Dim nLastTweetID As Decimal

            ' A missing or unparseable LastTweetID starts the feed at 0.
            If Decimal.TryParse(LastTweetID, nLastTweetID) Then
                _TwitterFeeds.Add(New CTwitterPoll(strScreenName, CStr(NotifyHWND), nLastTweetID))
            Else
                _TwitterFeeds.Add(New CTwitterPoll(strScreenName, CStr(NotifyHWND), 0D))
            End If

        Else
            BRDebug.Append(strScreenName + " is already in list", DebugMode.Normal, DebugIndent.None)
        End If

        ListFeeds()

        tmrPoll.Interval = GetTimerDelay(_TwitterFeeds.Count, CInt(Val(If(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GaldeLio\Myriad News v4.5\Capture\Twitter", "MaxTwitterRequestsPerQuarterHour", 150), 150))))

        tmrPoll.Enabled = False
        tmrPoll.Enabled = True

        ' Runs the normal tick with all its guards, so nothing is fetched while unauthorised or
        ' while a poll is already running.
        tmrPoll_Tick(Me, New EventArgs)

        BRDebug.Append("Finish AddTwitterFeed - " + strScreenName, DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Rebuilds the visible user list in screen-name order and sets the status to Waiting when
    ''' feeds exist or Ready when none do.
    ''' </summary>
    Private Sub ListFeeds()
        Dim feedcount As Long

        BRDebug.Append("Start ListFeeds", DebugMode.Normal, DebugIndent.Indent)

        lstUsers.Items.Clear()
        BRDebug.Append("Sorting Feeds", DebugMode.Normal, DebugIndent.None)
        ' Sorting a query leaves the order of _TwitterFeeds itself unchanged.
        Dim sfFeeds = From fd In _TwitterFeeds Order By fd.ScreenName

        BRDebug.Append("Listing Feeds", DebugMode.Normal, DebugIndent.None)
        For feedcount = 0 To sfFeeds.Count - 1
            lstUsers.Items.Add(sfFeeds(CInt(feedcount)).ScreenName)
        Next

        lstUsers.Refresh()

        If sfFeeds.Count <> 0 Then
            lblStatusPanel.Text = TEXT_IDLE
        Else
            lblStatusPanel.Text = TEXT_NOFEEDS
        End If

        BRDebug.Append("Finish ListFeeds", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Private Sub mnuAuthorise_Click(sender As Object, e As EventArgs) Handles mnuAuthorise.Click
        tmrAuthorise_Tick(Me, New EventArgs)
    End Sub

    Private Delegate Sub AddToRecentLogDelegate(ByVal [str] As String)
    ''' <summary>
    ''' Safe to call from any thread; it re-enters itself on the UI thread, and any exception is
    ''' only written to the debug log.
    ''' </summary>
    Private Sub AddToRecentLog(ByVal [str] As String)
        Try
            'Is this the main UI thread?
            If Me.InvokeRequired Then
                'No, return through the UI thread
                Me.Invoke(New AddToRecentLogDelegate(AddressOf AddToRecentLog), New Object() {[str]})
            Else
                BRDebug.Append("Start AddToRecentLog : " + [str], DebugMode.Normal, DebugIndent.Indent)
                ' Turns the {22} placeholder used in outgoing messages back into a real quote for
                ' display.
                lstLog.Items.Add([str].Replace("{22}", """"))

                ' One item is added per call, so dropping the oldest keeps the log at no more than
                ' 1000 lines.
                If lstLog.Items.Count > 1000 Then
                    lstLog.Items.RemoveAt(0)
                End If

                ' Selecting the newest line scrolls it into view.
                lstLog.SelectedIndex = lstLog.Items.Count - 1
                lstLog.Refresh()
                BRDebug.Append("Finish AddToRecentLog : " + [str], DebugMode.Normal, DebugIndent.Outdent)
            End If
        Catch ex As Exception
            BRDebug.Append("Finish AddToRecentLog : Error : " + ex.Message, DebugMode.Normal, DebugIndent.Outdent)
        End Try
    End Sub

    Private Delegate Sub SetStatusCaptionDelegate(ByVal [str] As String)
    ''' <summary>
    ''' Marshals to the UI thread like AddToRecentLog; errors are swallowed.
    ''' </summary>
    Private Sub SetStatusCaption(ByVal [str] As String)
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New SetStatusCaptionDelegate(AddressOf SetStatusCaption), New Object() {[str]})
            Else
                lblStatusPanel.Text = str
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends one tweet as a key="value" message to the given window and logs it; returns True only
    ''' when it was actually sent, which the poll uses to decide whether to advance the feed's last
    ''' ID.
    ''' </summary>
    Private Function PostTweetToWindow(Tweet As CTwitter.QuareraTweet?, HWND As Integer) As Boolean
        Dim sbData As StringBuilder
        Dim strTweetText As String

        BRDebug.Append("Start PostTweetToWindow", DebugMode.Normal, DebugIndent.Indent)

        If Tweet Is Nothing Then
            BRDebug.Append("Finish PostTweetToWindow - no tweet", DebugMode.Normal, DebugIndent.Outdent)
            Return False
        End If

        ' A style of 0 is treated as the target window no longer existing, so nothing is sent.
        If NativeMethods.GetWindowLong(HWND, GetWindowLongFlagsEnum.GWL_STYLE) = 0 Then
            BRDebug.Append("Finish PostTweetToWindow - no Window", DebugMode.Normal, DebugIndent.Outdent)
            Return False
        End If

        ' Fields are space-separated name="value" pairs, the same shape as the commands WndProc
        ' parses.
        sbData = New StringBuilder("")
        With sbData
            .Append("DataType=""" & "Tweet" & """ ")
            .Append("Reference=""" & TWITTER_POLL_REF.ToString & """ ")
            .Append("ScreenName=""" & Tweet.Value.User & """ ")
            .Append("TweetID=""" & Tweet.Value.ID & """ ")
            .Append("DatePosted=""" & Tweet.Value.DateCreated & """ ")
            BRDebug.Append("Checking for images in Tweet", DebugMode.Normal, DebugIndent.None)
            ' The image fields are included only if the file at LocalImagePath exists on disk;
            ' HasImage is -1 or 0.
            If My.Computer.FileSystem.FileExists(Tweet.Value.LocalImagePath) Then
                .Append("HasImage=""-1"" ")
                .Append("ImageFilename=""" & Tweet.Value.LocalImagePath & """ ")
            Else
                .Append("HasImage=""0"" ")
            End If

            ' Embedded quotes become {22} so they cannot end the quoted TweetText value early;
            ' &amp; is decoded to &.
            strTweetText = Tweet.Value.Text.Replace("""", "{22}").Replace("&amp;", "&")
            .Append("TweetText=""" & strTweetText & """")
        End With

        BRDebug.Append("Sending data to Window", DebugMode.Normal, DebugIndent.None)

        SendStringToWindow(HWND, sbData.ToString)
        AddToRecentLog(CStr(Tweet.Value.DateCreated) + " : " + Tweet.Value.User + " : " + strTweetText)

        BRDebug.Append("Finish PostTweetToWindow", DebugMode.Normal, DebugIndent.Outdent)
        Return True
    End Function

    ''' <summary>
    ''' Packs the text into unmanaged memory as a COPYDATASTRUCT and sends it with WM_COPYDATA.
    ''' </summary>
    Private Sub SendStringToWindow(ByRef HWND As Integer, ByRef Data As String)
        Dim cds As COPYDATASTRUCT
        Dim ptrMem As IntPtr

        BRDebug.Append("Start SendStringToWindow : " + Data, DebugMode.Normal, DebugIndent.Indent)
        BRDebug.Append("Allocating mem", DebugMode.Normal, DebugIndent.None)

        ' Two unmanaged blocks are needed, one for the struct and one for the ANSI text it points
        ' to.
        ptrMem = Marshal.AllocHGlobal(Marshal.SizeOf(cds))
        cds.dwData = New IntPtr(4)
        cds.lpData = Marshal.StringToHGlobalAnsi(Data)
        ' Length is sent without a terminator, matching how WndProc reads incoming data by byte
        ' count.
        cds.cbData = Encoding.ASCII.GetByteCount(Data)

        BRDebug.Append("Struct to Ptr", DebugMode.Normal, DebugIndent.None)
        Marshal.StructureToPtr(cds, ptrMem, False)
        BRDebug.Append("Sending Ptr", DebugMode.Normal, DebugIndent.None)
        ' SendMessage waits until the receiving window has handled the message, which is what
        ' makes freeing both blocks immediately afterwards valid.
        NativeMethods.SendMessage(HWND, WM_COPYDATA, IntPtr.Zero, ptrMem)
        BRDebug.Append("Freeing mem", DebugMode.Normal, DebugIndent.None)
        Marshal.FreeHGlobal(ptrMem)
        Marshal.FreeHGlobal(cds.lpData)

        BRDebug.Append("Finish SendStringToWindow", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

#Region "Timers"
    ''' <summary>
    ''' Also invoked directly by mnuAuthorise_Click; either way it makes an ordinary, non-forced
    ''' authorisation attempt.
    ''' </summary>
    Private Sub tmrAuthorise_Tick(sender As Object, e As EventArgs) Handles tmrAuthorise.Tick
        Authorise(False)
    End Sub

    ''' <summary>
    ''' Shared entry for the timer, AddTwitterFeed and the Check Now menu; it quits early when busy,
    ''' with no feeds or when unauthorised, and otherwise prunes dead subscriptions before polling.
    ''' </summary>
    Private Async Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        Dim nCount As Long

        BRDebug.Append("Start tmrPoll_Tick", DebugMode.Normal, DebugIndent.Indent)

        If _IsPolling Then
            BRDebug.Append("Finish tmrPoll_Tick - Busy", DebugMode.Normal, DebugIndent.Outdent)
            Exit Sub
        End If

        If _TwitterFeeds.Count = 0 Then
            BRDebug.Append("Finish tmrPoll_Tick - No Feeds", DebugMode.Normal, DebugIndent.Outdent)
            Exit Sub
        End If

        If _Authorised = False Then
            BRDebug.Append("Finish tmrPoll_Tick - Not Authorised", DebugMode.Normal, DebugIndent.Outdent)
            Exit Sub
        End If

        BRDebug.Append("Removing orphaned feeds", DebugMode.Normal, DebugIndent.None)
        ' Walks backwards because RemoveTwitterFeed deletes the entry and restarts the poll timer.
        For nCount = _TwitterFeeds.Count - 1 To 0 Step -1
            If NativeMethods.GetWindowLong(_TwitterFeeds(CInt(nCount)).NotifyHWND, GetWindowLongFlagsEnum.GWL_STYLE) = 0 Then
                RemoveTwitterFeed(_TwitterFeeds(CInt(nCount)).ScreenName, _TwitterFeeds(CInt(nCount)).NotifyHWND)
            End If
        Next

        ' Control returns to the message loop at the first await inside the poll, so the UI stays
        ' responsive while feeds are checked.
        Await PollTwitterAsync()

        BRDebug.Append("Finish tmrPoll_Tick", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread in steps separated by awaits, querying each feed in turn and
    ''' forwarding its new tweets; _IsPolling stays set until the whole list is done.
    ''' </summary>
    Private Async Function PollTwitterAsync() As Task
        ' Set before the yield, so a call that comes before the poll goes on finds it busy.
        _IsPolling = True

        ' Yields immediately, so the caller returns before the first feed is queried.
        Await Task.Yield

        Dim lstTweets As List(Of CTwitter.QuareraTweet) = Nothing

        BRDebug.Append("Start PollTwitterThread", DebugMode.Normal, DebugIndent.Indent)

        For nFeed = 0 To _TwitterFeeds.Count - 1
            ' An authorisation in progress abandons the rest of this pass; the remaining feeds
            ' wait for the next tick.
            If _RequestingAuth Then Exit For

            Me.SetStatusCaption(TEXT_CHECK)
            BRDebug.Append("Checking feed : " + _TwitterFeeds(nFeed).ScreenName.ToUpper, DebugMode.Normal, DebugIndent.None)

            ' Feeds with no window, no name or no network are skipped but still get the pause
            ' below.
            If _TwitterFeeds(nFeed).NotifyHWND = 0 Then
                BRDebug.Append("No HWND", DebugMode.Normal, DebugIndent.None)
            ElseIf _TwitterFeeds(nFeed).ScreenName.Trim.Length = 0 Then
                BRDebug.Append("No ScreenName", DebugMode.Normal, DebugIndent.None)
            ElseIf My.Computer.Network.IsAvailable = False Then
                BRDebug.Append("Network unavailable", DebugMode.Normal, DebugIndent.None)
            Else
                lstTweets = Nothing

                Try
                    BRDebug.Append("Querying " + _TwitterFeeds(nFeed).ScreenName, DebugMode.Normal, DebugIndent.None)
                    ' Asks only for tweets newer than the stored ID; on an exception lstTweets
                    ' stays Nothing and the feed is passed over this time.
                    lstTweets = _Twitter.GetTweetsSinceID(_TwitterFeeds(nFeed).ScreenName, CStr(_TwitterFeeds(nFeed).LastTweetIDReceived))
                Catch ex As Exception
                    BRDebug.Append("Error querying " + _TwitterFeeds(nFeed).ScreenName + " : " + ex.Message, DebugMode.Normal, DebugIndent.None)
                    AddToRecentLog("ERROR querying for " + _TwitterFeeds(nFeed).ScreenName + " : " + ex.Message)
                End Try

                If lstTweets IsNot Nothing Then
                    ' Oldest first, so the receiving window gets tweets in the order they were
                    ' posted.
                    Dim sqTweets = From tw In lstTweets Order By tw.DateCreated

                    For nCount = 0 To sqTweets.Count - 1
                        If PostTweetToWindow(sqTweets(nCount), _TwitterFeeds(nFeed).NotifyHWND) Then
                            ' The stored ID only moves forward and only after a successful send.
                            ' Example: stored 100, tweets 101 and 102 delivered gives 102; if the
                            ' window had gone, it stays 100 and those tweets are fetched again
                            ' next time.
                            If CDbl(sqTweets(nCount).ID) > CDbl(_TwitterFeeds(nFeed).LastTweetIDReceived) Then
                                BRDebug.Append("Storing lastID : " + sqTweets(nCount).ID.ToString, DebugMode.Normal, DebugIndent.None)
                                _TwitterFeeds(nFeed).LastTweetIDReceived = CDec(sqTweets(nCount).ID)
                            End If
                        End If
                    Next
                End If
            End If

            ' Spaces out requests between feeds; during this await WM_COPYDATA messages are
            ' processed and can change _TwitterFeeds.
            Await Task.Delay(2000)

            ' Feeds removed during the delay shorten the list, so the loop ends at its new end.
            If nFeed + 1 >= _TwitterFeeds.Count Then Exit For
        Next

        Me.SetStatusCaption(TEXT_IDLE)
        _IsPolling = False

        BRDebug.Append("Finish PollTwitterThread", DebugMode.Normal, DebugIndent.Outdent)
    End Function

#End Region

    ''' <summary>
    ''' Shows the tray balloon only while the per-user ShowBalloonTip flag is non-zero (default 1),
    ''' then stores 0 so it appears just once per user.
    ''' </summary>
    Private Sub ShowBalloon()
        Dim regAccess As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(TWITTER_ACCESS_REG, True)
        Dim ShowTip As Integer = 1

        If regAccess IsNot Nothing Then
            ' Val tolerates string or numeric registry data; a missing value reads as 1.
            ShowTip = CInt(Val(regAccess.GetValue("ShowBalloonTip", 1)))
        End If

        If ShowTip <> 0 Then
            notMain.BalloonTipTitle = "Twitter Capture by GaldeLio"
            notMain.BalloonTipText = "The application will continue to run while in the System Tray.  Click the application icon to restore it."
            notMain.BalloonTipIcon = ToolTipIcon.Info
            notMain.ShowBalloonTip(10 * 1000)
        End If

        ' With no key present, Registry.SetValue creates it, so the flag is written either way.
        If regAccess IsNot Nothing Then
            If ShowTip <> 0 Then
                regAccess.SetValue("ShowBalloonTip", 0)
            End If
            regAccess.Close()
        Else
            If ShowTip <> 0 Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & TWITTER_ACCESS_REG, "ShowBalloonTip", 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the stored credentials and then forces a fresh authorisation; polling stops at its
    ''' next feed while this runs.
    ''' </summary>
    Private Sub mnuResetCredentials_Click(sender As Object, e As EventArgs) Handles mnuResetCredentials.Click
        If MsgBox("Reset credentials ?" + vbLf + vbLf + "Receiving further Tweets will require re-authentication.", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            _Twitter.ResetCredentials()
            Authorise(True)
        End If
    End Sub

    Private Sub lstLog_MouseDown(sender As Object, e As MouseEventArgs) Handles lstLog.MouseDown
        If e.Button = MouseButtons.Right Then
            ' Copy is offered only when the log has lines, and it copies just the selected line.
            mnuCopy.Enabled = (lstLog.Items.Count <> 0)
            cmsCopy.Show(lstLog, e.Location)
        End If
    End Sub

    Private Sub mnuCopy_Click(sender As Object, e As EventArgs) Handles mnuCopy.Click
        If lstLog.SelectedItem IsNot Nothing Then
            Clipboard.SetText(lstLog.SelectedItem.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Goes through the same guards as the timer, so a poll already under way is not duplicated.
    ''' </summary>
    Private Sub mnuCheckTweetsNow_Click(sender As Object, e As EventArgs) Handles mnuCheckTweetsNow.Click
        tmrPoll_Tick(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A left click restores the window; a right click keeps the icon visible while its context
    ''' menu is shown.
    ''' </summary>
    Private Sub notMain_MouseUp(sender As Object, e As MouseEventArgs) Handles notMain.MouseUp
        If e.Button = MouseButtons.Left Then
            RestoreWindow()
        ElseIf e.Button = MouseButtons.Right Then
            notMain.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Making the form visible before returning it to Normal state, then calling the Resize
    ''' handler, hides the tray icon again.
    ''' </summary>
    Private Sub RestoreWindow()
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
        frmMain_Resize(Me, EventArgs.Empty)
    End Sub

    Private Sub OpenWindow(sender As Object, e As EventArgs)
        RestoreWindow()
    End Sub

    ''' <summary>
    ''' Tray Exit reuses the File menu path, including its confirmation prompt.
    ''' </summary>
    Private Sub CloseApplication(sender As Object, e As EventArgs)
        mnuExit_Click(Me, EventArgs.Empty)
    End Sub
End Class
