' Opens the station attributes dialog, reads the list of media custom field types, and creates
' opened SQL connections for this part of MyriadDatabase. Editing attributes first loads the
' selected station. For a child station, the user is asked whether to edit the parent's attributes
' instead, and an accepted dialog re-caches all station attributes. Custom field types are read in
' FieldType order into an observable collection. The connection factories return only an opened
' connection, disposing it and rethrowing if opening fails, so the caller owns and must dispose
' what it receives.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.MyriadMediaEngineCore5
Imports Microsoft.VisualBasic.CompilerServices

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase


#Region "Stations"
    Public Async Function DisplayStationAttributesAsync(parentElement As FrameworkElement, selectedStationId As Integer) As Task(Of Boolean)
        Dim selectedStationInfo = Await ReadStationInfoAsync(selectedStationId, False)
        If selectedStationInfo Is Nothing Then Return False
        ' A child station inherits its attributes, so a No answer ends here with False and no
        ' dialog is shown.
        If selectedStationInfo.ParentStationId IsNot Nothing Then
            Dim parentStationInfo = Await ReadStationInfoAsync(selectedStationInfo.ParentStationId.Value, False)
            Dim answer = MessageBox.Show($"Because this station ({selectedStationInfo.ToString}) is a child of '{If(parentStationInfo?.ToString, "")}', then it gets its attributes from that station. {vbCrLf}{vbCrLf}Do you want to continue and edit the attributes for '{If(parentStationInfo?.ToString, "")}'?)",
            GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If answer = MessageBoxResult.No Then Return False
        End If
        ' The window is given FamilyStationId rather than selectedStationId, so for a child it
        ' edits the family's attributes.
        Dim stationAttributesWindow As New GaldeLio.MyriadDatabaseCore5.Stations.Attributes.StationAttributesWindow(Me, selectedStationInfo.FamilyStationId)
        ' The owner is taken directly from a Window, otherwise looked up from the element; with a
        ' Nothing element, the dialog has no owner.
        If TypeOf parentElement Is Window Then
            stationAttributesWindow.Owner = CType(parentElement, Window)
        ElseIf parentElement IsNot Nothing Then
            stationAttributesWindow.Owner = HelperWpf.FindParent(Of Window)(parentElement)
        End If
        ' ShowDialog returns a nullable Boolean, so both False and Nothing count as cancelled, and
        ' the cache is refreshed only after acceptance.
        If stationAttributesWindow.ShowDialog = True Then
            Await CacheAllStationAttributesAsync()
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Media Custom Fields"
    ''' <summary>
    ''' Get a list of all of the current Custom Fields that are stored in this database file.
    ''' </summary>
    Public Async Function ReadMediaCustomFieldTypesAsync() As Task(Of ObservableCollection(Of MediaCustomFieldType))
        Try
            Using newConnection = GetNewDbConnection(False)
                Try

                    Dim newItems As New ObservableCollection(Of MediaCustomFieldType)

                    ' The column is named with NameOf, so the FieldType property name must match
                    ' the table column.
                    Dim sql As String = $"Select * FROM [MediaCustomFieldTypes] ORDER BY {NameOf(MediaCustomFieldType.FieldType)} ASC"
                    Using cmdTrans As New SqlCommand(sql.ToString, newConnection)

                        Try
                            Using reader = Await cmdTrans.ExecuteReaderAsync
                                While reader.Read
                                    Dim fieldTypeItem As New MediaCustomFieldType(DatabaseFn.SafeItem(Of MediaCustomFieldType.FieldDefaultTypesEnum)(reader, NameOf(MediaCustomFieldType.FieldType), Nothing),
                                                                                  DatabaseFn.SafeItem(reader, NameOf(MediaCustomFieldType.Description), ""))
                                    newItems.Add(fieldTypeItem)
                                End While
                            End Using
                        Catch ex As Exception
                            ' After a read error is reported, execution continues and the possibly
                            ' partial list is still returned.
                            ___BRDebug.ReportError("reading the Media Custom Field Types from the database", ex, True)
                        End Try

                    End Using

                    Return newItems

                Catch ex As Exception
                    ' Failures outside the reader block give Nothing rather than an empty list, so
                    ' callers must check for both.
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

    Public Async Function GetNewDbConnectionAsync(Optional allowMultipleActiveResultsSets As Boolean = False) As Task(Of SqlConnection)
        ' Multiple active result sets are enabled only when asked for, by appending the keyword to
        ' the stored connection string.
        Dim newConnection As New SqlConnection(_DatabaseConnectionString & IIf(allowMultipleActiveResultsSets, "MultipleActiveResultSets=True;", ""))
        Try
            Await newConnection.OpenAsync
            Return newConnection
        Catch ex As Exception
            MetricsWatcher.TrackException(ex, "gettingNewDbConnection", Nothing, Nothing)
            newConnection.Dispose()
            Throw
        End Try
    End Function

    Public Async Function GetNewDbConnectionAsync(cancellationToken As System.Threading.CancellationToken) As Task(Of SqlConnection)
        Dim newConnection As New SqlConnection(_DatabaseConnectionString)
        Try
            Await newConnection.OpenAsync(cancellationToken)
            Return newConnection
        Catch ex As TaskCanceledException
            newConnection.Dispose()
            Throw
        Catch ex As Exception
            ' Any other open failure is recorded before the connection is disposed.
            MetricsWatcher.TrackException(ex, "gettingNewDbConnection", Nothing, Nothing)
            newConnection.Dispose()
            Throw
        End Try
    End Function

End Class
