Imports System.Windows

Namespace Common5
Friend Class AboutWindow

    ''' <summary>
    ''' Created with this window as its argument; the OK click and the license link click report to
    ''' it.
    ''' </summary>
    Private ReadOnly _WindowWatcher As New Metrics.WindowWatcher(Me)

    ''' <summary>
    ''' Holds the path to the name of the optional additional license file
    ''' </summary>
    Private _AdditionalLicenseTextFilename As String

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Reads the ProductVersion from the file version resource of the assembly's file on disk, so
    ''' the assembly needs a non-empty Location.
    ''' </summary>
    Public Function GetInformationalVersion(ByVal myAssembly As Reflection.Assembly) As String
        Return FileVersionInfo.GetVersionInfo(myAssembly.Location).ProductVersion
    End Function

    Private Sub AboutWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Uses the assembly title, or the assembly name without any extension when no title is
        ' set.
        Dim title As String = If(My.Application.Info.Title <> "", My.Application.Info.Title, System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName))
        Me.Title = String.Format("About {0}", title)

        productnameTextBlock.Text = My.Application.Info.ProductName

        'Version information
        Dim fileInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)

        Dim fileVersion As String = fileInfo.FileVersion

        ' The informational version comes from the application's resource assembly, while
        ' fileVersion above comes from the executing assembly, so the two values can differ.
        Dim myVersion As String = GetInformationalVersion(Windows.Application.ResourceAssembly)

        ' VB treats Nothing as "" in string comparison, so an empty or missing informational
        ' version both fall back to the assembly version.
        If myVersion <= "" Then
            myVersion = My.Application.Info.Version.ToString
        End If

        versionTextBlock.Text = String.Format("Version {0} (v{1})", myVersion, fileVersion)

        'Let's convert the filebuild number to the date...

        If fileInfo.FileBuildPart > 17000 Then

            ' The build part encodes the date: its thousands are the year offset from 2000, and
            ' its remainder is the day of that year. The private part gives hours times 100 plus
            ' minutes, so 1435 adds 14 hours and 35 minutes.
            Dim fileBuild As Integer = fileInfo.FileBuildPart
            Dim filePrivatePart As Integer = fileInfo.FilePrivatePart

            Try

                Dim thisBuildDate As New DateTime(2000 + fileBuild \ 1000, 1, 1)
                thisBuildDate = thisBuildDate.AddDays(fileBuild Mod 1000)
                ' Day 1 must land on 1 January, so one day is taken back after adding the
                ' remainder. A remainder of 0 gives the last day of the previous year.
                thisBuildDate = thisBuildDate.AddDays(-1)
                thisBuildDate = thisBuildDate.AddHours(filePrivatePart \ 100)
                thisBuildDate = thisBuildDate.AddMinutes(filePrivatePart Mod 100)
                ' If the date can't be built, the exception is swallowed and the built text is
                ' left as it is.
                builtTextBlock.Text = String.Format("(Built: {0})", thisBuildDate.ToString)

            Catch ex As Exception

            End Try
        Else
            builtTextBlock.Text = ""
        End If


        copyrightTextBlock.Text = My.Application.Info.Copyright
        companyTextBlock.Text = My.Application.Info.CompanyName
        descriptionTextBlock.Text = My.Application.Info.Description

        'Display additional license file
        _AdditionalLicenseTextFilename = IO.Path.Combine(My.Application.Info.DirectoryPath, "License.txt")
        ' The license link shows only when a License.txt file sits in the application directory.
        AdditionaLicenseTextBlock.Visibility = If(IO.File.Exists(_AdditionalLicenseTextFilename), Visibility.Visible, Visibility.Collapsed)
    End Sub

#Region "Show Command"

    ''' <summary>
    ''' Takes the owner window as its command parameter, so a binding can pass the calling window.
    ''' </summary>
    Public Shared Property DisplayCommand As New Prism.Commands.DelegateCommand(Of Window)(AddressOf ExecuteDisplay)

    ''' <summary>
    ''' Show this window
    ''' </summary>
    ''' <param name="owner">Parent Window</param>
    Public Shared Sub ExecuteDisplay(ByVal owner As Window)
        Dim window As New AboutWindow With {
            .Owner = owner}
        ' ShowDialog blocks until the dialog closes, for example when OK sets DialogResult.
        window.ShowDialog()
        window.Close()
    End Sub
#End Region

    Private Sub LicenseHyperLink_Click(sender As Object, e As RoutedEventArgs) Handles LicenseHyperLink.Click

        _WindowWatcher.TrackEvent("LicenseHyperLink")

        Try
            ' Opens the license file with whatever program the shell associates with it. Any
            ' failure is ignored.
            Process.Start(_AdditionalLicenseTextFilename)
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
