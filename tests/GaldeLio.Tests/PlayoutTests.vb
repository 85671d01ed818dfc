Imports System.Xml.Linq
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GaldeLio.MyriadPlayoutCore5.Hardware.HardwareManagerBase

' 007 (GaldeLio.MyriadPlayoutCore5): the hardware line assignments and their settings XML, the
' hardware manager driving the hardware server stand-in's GPIO device, and the command text
' structures. Checked by reading, as Mono cannot run them:
' - SplitMediaPlayerEmulator and MediaItemJumpSet: each makes a Metrics.ObjectWatcher (MediaDeviceBase's field, the jump set's own), and Metrics holds a WithEvents WPF Application; the emulator's items are MediaItems, whose DefaultBackColor is a WPF Color.
' - Favourites set files (FavouritesSetList.ReloadSets, 005's FavouritesSet): a FavouritesSetListItem and a FavouritesSet each make FavouriteItemViewModels, which hold a MediaItem; once anything in the process has failed to load MediaItem (its WPF Color), they fail too, so they pass alone but not in the suite.
' - PlayoutSettingsCore profiles: its constructor runs the PlayoutCoreLicenseChecker (an unlicensed MessageBox), and its AudioEditor MediaEditorSettings holds a DelegateCommand(Of Window).
' - DuplicateMediaFinder: it needs a MyriadDatabase, whose constructor is a licence check naming MessageBox, and its matching runs on SearchMediaAsync's SQL Server results.
Public Class PlayoutTests

    Private Shared Function NewManager(port As Integer) As HardwareManager
        Dim manager As New HardwareManager
        manager.DeviceConnections(0) = New DeviceConnection With {.ServerAddress = "localhost", .ServerPort = port, .DeviceReference = 0, .Description = "Studio GPIO"}
        Dim play As New LineAssignment(New FavouriteControl With {.FavouriteIndex = 3})
        play.Address.AddressString = "{0:2}"
        manager.LineAssignments.Add(play)
        Dim lamp As New LineAssignment(New FavouriteStatus(FavouriteStatus.DisplayEnum.HasItem, 3))
        lamp.Address.AddressString = "{0:9}"
        lamp.Description = "Favourite 3 lamp"
        manager.LineAssignments.Add(lamp)
        Return manager
    End Function

    <Fact>
    Public Sub LineAssignmentXmlRoundTrips()
        Dim saved As XElement = NewManager(12600).Xml

        Dim loaded As New HardwareManager
        loaded.Xml = saved

        Assert.Equal("Studio GPIO", loaded.DeviceConnections(0).Description)
        Assert.Equal(12600, loaded.DeviceConnections(0).ServerPort)
        Assert.Equal(2, loaded.LineAssignments.Count)
        Dim play = loaded.LineAssignments(0)
        Assert.Equal("{0:2}", play.Address.AddressString)
        Assert.Equal(3, DirectCast(play.Assignment, FavouriteControl).FavouriteIndex)
        Assert.Equal(play.Assignment.ToString, play.Description)
        Assert.Equal("Favourite 3 lamp", loaded.LineAssignments(1).Description)
        Assert.True(loaded.LineAssignments(1).Assignment.IsSame(New FavouriteStatus(FavouriteStatus.DisplayEnum.HasItem, 3)))
        Assert.Equal(saved.ToString, loaded.Xml.ToString)
    End Sub

    <Fact>
    Public Sub FavouriteStatusNeedsAFavouriteFromOne()
        Assert.True(New FavouriteStatus(FavouriteStatus.DisplayEnum.IsEmpty, 1).IsValid)
        Assert.False(New FavouriteStatus(FavouriteStatus.DisplayEnum.IsEmpty, 0).IsValid)
    End Sub

    <Fact>
    Public Sub EditedCopyLeavesTheAssignmentAlone()
        Dim original As New LineAssignment(New LogControl(LogControl.ActionEnum.SoftDelete))
        original.Address.AddressString = "{1:4}"

        Dim copy = HardwareManager.GetCopyOfLineAssignment(original)
        copy.Address.LineIndex = 5
        DirectCast(copy.Assignment, LogControl).Action = LogControl.ActionEnum.Home

        Assert.True(copy.Assignment IsNot original.Assignment)
        Assert.Equal("{1:4}", original.Address.AddressString)
        Assert.Equal(LogControl.ActionEnum.SoftDelete, DirectCast(original.Assignment, LogControl).Action)
    End Sub

    <Fact>
    Public Sub ManagerSetsAndReportsGpioLines()
        Dim manager = NewManager(12601)
        Dim reported As New List(Of LineAssignment)
        AddHandler manager.LineEvent, Sub(sender, assignment, e) If e.State = GaldeLio.Common5.HardwareLineStateEnum.On Then reported.Add(assignment)

        Assert.Equal(1, manager.ConnectDevices())
        Dim lampAddress = manager.LineAssignments(1).Address
        Assert.True(manager.SetHardwareLine(lampAddress, GaldeLio.Common5.HardwareLineStateEnum.On, TimeSpan.Zero, "test"))

        Assert.Equal(GaldeLio.Common5.HardwareLineStateEnum.On, manager.GetHardwareLineState(lampAddress))
        Assert.Contains(manager.LineAssignments(1), reported)
        Assert.Equal(GaldeLio.Common5.HardwareLineStateEnum.On, manager.LineAssignments(1).State)
        manager.RemoveAllConnections()
    End Sub

    <Fact>
    Public Sub CommandTextAndResults()
        Dim details As New CommandDetailsStructure(AreaEnum.Media) With {.Verb = "Play", .Parameters = "12", .Description = "Plays a media item"}
        Assert.Equal("Media.Play(12)", details.Format)
        Assert.Equal("Media.Play(12) - Plays a media item", details.Summary)
        details.Parameters = ""
        Assert.Equal("Media.Play", details.Format)

        Assert.Equal("InvalidVerb, No verb", New PerformResult(PerformResult.ResultEnum.InvalidVerb, "No verb").ToString)
        Assert.Equal("5", New PerformResult(PerformResult.ResultEnum.Success, "ignored", 5).ToString)
        Assert.Equal("Success", New PerformResult(PerformResult.ResultEnum.Success).ToString)
    End Sub

End Class
