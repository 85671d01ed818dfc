' Declares the calls that push a station's on-air state to an OCP5 endpoint, each keyed by a
' station reference string and answered with a BooleanResult. SetAllInformation sends the user,
' the show information and the now-playing items in one call, in place of the separate setters.
' Only registering for station callbacks is asynchronous, and it returns its own result type.
Imports System.Threading.Tasks
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.Ocp.Station
Imports GaldeLio.MyriadDatabaseCore5


Namespace Connections.Ocp5
    Public Interface IOcp5Manager
        Function SetControllerInformation(stationReference As String, controllerInformation As LocationInfo) As BooleanResult
        Function SetNowPlaying(stationReference As String, items As List(Of LogItem)) As BooleanResult
        Function SetCurrentShowInformation(stationReference As String, info As MyriadCore5.NowPlaying.ShowInformation) As BooleanResult
        Function SetCurrentUser(stationReference As String, user As MyriadUser) As BooleanResult


        Function SetAllInformation(stationReference As String, currentUser As MyriadUser, info As MyriadCore5.NowPlaying.ShowInformation, nowPlayingItems As List(Of LogItem)) As BooleanResult

        Function SendSocialMessage(stationReference As String, destinations As String, message As String, source As SendSocialMessageSourceEnum) As BooleanResult

        Function RegisterForOcpStationCallbacks(stationReference As String) As Task(Of RegisterForCallbacksResult)

        ''' <summary>
        ''' Result and an optional FailMessage from ResultBase describe the registration outcome,
        ''' and CurrentStatus carries the station status.
        ''' </summary>
        Class RegisterForCallbacksResult
            Inherits ResultBase
            ''' <summary>
            ''' Result keeps its default of 0, which is Ok, so an object built this way reads as a
            ''' success until Result is set.
            ''' </summary>
            Public Sub New()


            End Sub
            Public Sub New(result As RegisterResultEnum)
                Me.Result = result
            End Sub

            ''' <summary>
            ''' No constructor sets CurrentStatus, so it stays at its default unless assigned
            ''' afterwards.
            ''' </summary>
            Public Sub New(result As RegisterResultEnum, failMessage As String)
                Me.Result = result
                Me.FailMessage = failMessage
            End Sub

            Public Property Result As RegisterResultEnum
            Public Property CurrentStatus As OcpStationStatusEnum

            Public Enum RegisterResultEnum
                Ok
                StationNotFound
                FailedToRegister
            End Enum
        End Class
    End Interface

End Namespace
