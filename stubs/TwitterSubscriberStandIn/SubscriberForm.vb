' Stand-in for a program that subscribes to Twitter Capture's feeds: it sends Action=ADDFEED,
' REMOVEFEED and CLEARALL by WM_COPYDATA to the capture window, as such programs do, and lists
' the WM_COPYDATA messages (tweets) that come back.
Imports System.Runtime.InteropServices
Imports System.Text
Imports GaldeLio.TwitterCapture

Public Class SubscriberForm
    Inherits Form

    Private Const WM_COPYDATA As Integer = &H4A

    Private Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ''' <summary>Each WM_COPYDATA text received, oldest first.</summary>
    Public ReadOnly Received As New List(Of String)
    ''' <summary>The capture window; 0 finds the open frmMain of this process.</summary>
    Public Property CaptureWindow As Integer

    Private ReadOnly txtScreenName As New TextBox With {.Text = "someone", .Width = 150}
    Private ReadOnly txtLastTweetID As New TextBox With {.Text = "0", .Width = 80}
    Private ReadOnly lstReceived As New ListBox With {.Dock = DockStyle.Fill, .HorizontalScrollbar = True}

    Public Sub New()
        Text = "Subscriber (stand-in)"
        StartPosition = FormStartPosition.Manual
        Bounds = New Rectangle(0, 400, 800, 300)
        Dim Bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 32}
        Bar.Controls.AddRange({New Label With {.Text = "Screen name", .AutoSize = True}, txtScreenName,
                               New Label With {.Text = "Last tweet ID", .AutoSize = True}, txtLastTweetID,
                               CommandButton("Add feed", "ADDFEED"), CommandButton("Remove feed", "REMOVEFEED"), CommandButton("Clear all", "CLEARALL")})
        Controls.Add(lstReceived)
        Controls.Add(Bar)
    End Sub

    Private Function CommandButton(Caption As String, Action As String) As Button
        CommandButton = New Button With {.Text = Caption, .AutoSize = True}
        AddHandler CommandButton.Click, Sub() Send("Action=" & Action & " NotifyHWND=" & CInt(Handle) & " ScreenName=" & txtScreenName.Text & " LastTweetID=" & txtLastTweetID.Text)
    End Function

    ''' <summary>Sends Text by WM_COPYDATA to the capture window (ANSI, no terminator).</summary>
    Public Sub Send(Text As String)
        Dim Target As Integer = CaptureWindow
        If Target = 0 Then Target = CInt(Application.OpenForms.Cast(Of Form).First(Function(f) f.Name = "frmMain").Handle)
        Dim Bytes As Byte() = Encoding.Default.GetBytes(Text)
        Dim BytesHandle = GCHandle.Alloc(Bytes, GCHandleType.Pinned)
        Dim DataHandle = GCHandle.Alloc(New COPYDATASTRUCT With {.cbData = Bytes.Length, .lpData = BytesHandle.AddrOfPinnedObject}, GCHandleType.Pinned)
        Try
            NativeMethods.SendMessage(Target, WM_COPYDATA, Handle, DataHandle.AddrOfPinnedObject)
        Finally
            DataHandle.Free()
            BytesHandle.Free()
        End Try
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_COPYDATA Then
            Dim Data = CType(Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
            Received.Add(Marshal.PtrToStringAnsi(Data.lpData, Data.cbData))
            lstReceived.Items.Add(Received.Last)
        End If
        MyBase.WndProc(m)
    End Sub

End Class
