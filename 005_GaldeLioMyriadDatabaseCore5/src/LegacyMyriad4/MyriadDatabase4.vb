' Imports attribute names such as categories, styles and type names from a Myriad v4 or SE SQL
' database into the station attributes of the current MyriadDatabase.
' PromptToImportAttributesFromMyriad4Async handles the user side. It picks a source database,
' checks that it yields a description, asks for confirmation, asks whether to merge or overwrite,
' and then passes the choices to ImportAttributesFromMyriad4Async. That method decides which item
' types and attribute types to cover and queries a table named from each pair. It writes each new
' or changed name back through WriteStationAttribute. After every pair succeeds, it refreshes the
' attribute cache and the station item counts so they reflect the import.
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.CategoryImporter
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.ScheduleStorage
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore5.Stations

Namespace LegacyMyriad4
''' <summary>
''' Both functions are Shared, so callers use them without creating an instance.
''' </summary>
Public Class MyriadDatabase4

    ''' <summary>
    ''' Returns True only after the import succeeds and the success message is shown. It returns
    ''' False if no database is chosen, the database gives no description, the user cancels either
    ''' prompt, the import fails or any exception is caught.
    ''' </summary>
    Public Shared Async Function PromptToImportAttributesFromMyriad4Async(parentWindow As Window, database As MyriadDatabase, attributesStationId As Integer, specificItemType As MediaItemTypes?, specificAttributeType As AttributeTypeInfo.AttributesTypeEnum?) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        'look for a Myriad v4/SE Database
        Dim desiredDbType As DatabaseDescription.DatabaseTypeEnum = DatabaseDescription.DatabaseTypeEnum.StationDB4
        ' When specificItemType is Nothing, the nullable comparison yields Nothing, which If
        ' treats as False, so the StationDB4 database type stays selected.
        If specificItemType = MediaItemTypes.AdvertBreak Then
            desiredDbType = DatabaseDescription.DatabaseTypeEnum.Adverts
        End If
        Dim dbname As String = SelectDatabaseWindow.Show(parentWindow, database.FileLocations.SqlConnectionSettings.ConnectionString, desiredDbType, "Import Category/Type/Style etc. names from a Myriad v4 or SE Database", New SelectDatabaseParams With {.AllowEditing = False})
        ' A null or whitespace name means no database was chosen in the selection window, so
        ' nothing is read.
        If String.IsNullOrWhiteSpace(dbname) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No DB Selected")
            Return False
        End If

        ' Declared outside the Try so the Catch and Finally blocks can reach it; it stays Nothing
        ' until the import itself begins.
        Dim waitCur As WaitCursor = Nothing
        Try
            'open an SQL Database connection
            Using sqlConn As SqlConnection = Await database.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(dbname, False)

                'see if it is actually a Myriad v4/SE database with some names
                Dim dbInfos = Await Databases.ReadDatabaseDescriptionsAsync(sqlConn, Nothing, False)
                ' This connection is opened only to check that ReadDatabaseDescriptionsAsync
                ' returns at least one description, whose text is then quoted in the confirmation
                ' prompt. It closes at End Using, before the import opens its own connections.
                If dbInfos Is Nothing OrElse dbInfos.Count = 0 Then
                    MessageBox.Show($"The database '{dbname}' is not a valid Myriad v4/SE database so cannot be imported from", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "No DBInfo")
                    Return False
                End If

                'check user really wants to do this
                Dim cont As MessageBoxResult = MessageBox.Show($"Are you sure you want to import the Attribute names - i.e. Category names / Styles ('Tags') etc. - from:{vbCrLf}{vbCrLf}    '{dbInfos.FirstOrDefault().Description}' ", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                ' The prompt defaults to No, so the import proceeds only when the user actively
                ' answers Yes.
                If cont = MessageBoxResult.No Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "user cancelled")
                    Return False
                End If
            End Using

            'ask about merging with existing attributes
            Dim mergeAttributes As Boolean = False
            Dim overrideExisting As MessageBoxResult = MessageBox.Show($"Do you want the imported attribute names to be added as a suffix to any existing attributes?{vbCrLf}{vbCrLf}If you answer 'No' then the existing names will be overwritten with the imported name)", GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
            ' Yes sets suffix merging, No leaves mergeAttributes False so existing names are
            ' overwritten, and Cancel stops before anything is written.
            Select Case overrideExisting
                Case MessageBoxResult.Cancel
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "user cancelled")
                    Return False
                Case MessageBoxResult.Yes
                    mergeAttributes = True
            End Select

            'do the import
            waitCur = New WaitCursor
            ' The source database is reached with the current database's SQL connection settings
            ' plus the chosen name, and silentMode keeps its default of False.
            If Not (Await ImportAttributesFromMyriad4Async(database, attributesStationId, database.FileLocations.SqlConnectionSettings, dbname, specificItemType, specificAttributeType, mergeAttributes)) Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed")
                Return False
            End If
            waitCur.Dispose()

            'advise it succeded
            MessageBox.Show("All valid Attribute names i.e. Category Names / Styles ('Tags') in the Myriad v4/SE Database have been successfully imported.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Asterisk)

            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
            Return True

        Catch ex As Exception
            If waitCur IsNot Nothing Then waitCur.Dispose()
            ' Any exception caught here, at whatever stage it was raised, is reported under the
            ' single "reading basic information" message.
            ___BRDebug.ReportError("reading basic information from the selected database", ex, False)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
            Return False
        Finally
            If waitCur IsNot Nothing Then waitCur.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns False without reporting when database, sqlConnSettings or dbName is missing. It also
    ''' returns False when existing attributes can't be read, when a write fails or when an
    ''' exception is caught. Otherwise it returns True after refreshing the attribute cache and the
    ''' item counts.
    ''' </summary>
    Public Shared Async Function ImportAttributesFromMyriad4Async(database As MyriadDatabase, stationId As Integer, sqlConnSettings As SqlConnectionSettings, dbName As String, specificItemType As MediaItemTypes?, specificAttributeType As AttributeTypeInfo.AttributesTypeEnum?, mergeDescriptions As Boolean, Optional silentMode As Boolean = False) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        'just check we have what we need
        If database Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No database")
            Return False
        End If
        If sqlConnSettings Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No sqlConn Info")
            Return False
        End If
        If String.IsNullOrWhiteSpace((dbName)) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No DB Name")
            Return False
        End If

        'see if this is talklime - alway use 'overwrite descriptions' to import Journos
        Dim isTalklime As Boolean = False
        Dim esci = Await database.ReadStationEnablerCodeAsync(stationId, False, False, silentMode)
        ' When esci is returned with SchedulePlus set, isTalklime adds Type1, Type2 and Type3 to
        ' the default attribute list for Jingle and Music.
        If esci IsNot Nothing AndAlso esci.SchedulePlus Then isTalklime = True

        'read the data from the current Myriad v4 database
        Try
            ' Both connections open the same dbName, and the queries below run on sqlConn.
            Using sqlConn As SqlConnection = Await sqlConnSettings.GetDatabaseConnectionAsync(dbName, silentMode),
                sqlConnMy4 As SqlConnection = Await sqlConnSettings.GetDatabaseConnectionAsync(dbName, silentMode)

                ' This inner Try reports query and write failures, while the outer Try reports
                ' failures in opening the connections, each with its own message.
                Try
                    'convert our selected item types into a list
                    Dim itemTypes As New List(Of MyriadItemTypes)
                    ' For example, a specificItemType of Music gives just Music, while Nothing
                    ' gives Jingle, Music and Advert in that order.
                    If specificItemType.HasValue Then
                        itemTypes.Add(specificItemType)
                    Else
                        'import attributes for all actual library item types
                        itemTypes.AddRange({MyriadItemTypes.Jingle, MyriadItemTypes.Music, MyriadItemTypes.Advert})
                    End If

                    'itterate our list
                    For Each currItemType In itemTypes

                        'convert our selected attribute types into a list
                        Dim attTypes As New List(Of AttributeTypeInfo.AttributesTypeEnum)
                        ' Without a specific attribute type, Jingle gets Category, then Type1 to
                        ' Type3 if isTalklime, then Style. Music gets Category and, if isTalklime,
                        ' Type1 to Type3. Advert gets Category and Style.
                        If specificAttributeType.HasValue Then
                            attTypes.Add(specificAttributeType)
                        Else

                            'get some types
                            attTypes.Add(AttributeTypeInfo.AttributesTypeEnum.Category)

                            'and a style of some sort
                            Select Case currItemType
                                Case MyriadItemTypes.Jingle, MyriadItemTypes.Music
                                    If isTalklime Then
                                        attTypes.AddRange({AttributeTypeInfo.AttributesTypeEnum.Type1, AttributeTypeInfo.AttributesTypeEnum.Type2, AttributeTypeInfo.AttributesTypeEnum.Type3})
                                    End If
                                    If currItemType = MyriadItemTypes.Jingle Then attTypes.Add(AttributeTypeInfo.AttributesTypeEnum.Style)

                                Case MyriadItemTypes.Advert
                                    attTypes.Add(AttributeTypeInfo.AttributesTypeEnum.Style)
                            End Select
                        End If

                        'itterate attributes for this type
                        For Each attType In attTypes

                            'get the existing ItemsStructure info for all these items (categories/jingle types, etc.) in our database
                            Dim ourAttributes As List(Of StationAttribute) = Await database.ReadStationAttributesAsync(stationId, currItemType, attType, silentMode)
                            ' Existing attributes are read once per item type and attribute type
                            ' pair. Nothing counts as a failure, whereas an empty list just means
                            ' every imported name is new.
                            If ourAttributes Is Nothing Then
                                ___BRDebug.ExitMethod2(DebugMode.Normal, $"failed to read any existing {attType} item names")
                                Return False
                            End If

                            'build a new query to read these names from the Category table in the selected Myriad v4 database
                            Dim query As String = ""

                            ' The table name comes from the enum names. Music with Category gives
                            ' "MusicCategories", Jingle with Type2 gives "JingleType2s", Jingle or
                            ' Music with Style gives "Styles", and Advert with Style gives
                            ' "AdvertCollisions".
                            Dim tableName As String = currItemType.ToString

                            'correct for some name differences
                            If currItemType = MyriadItemTypes.AudioImport Then tableName = "Audio"

                            'correct for Attribute type
                            Select Case attType
                                Case AttributeTypeInfo.AttributesTypeEnum.Category
                                    tableName &= "Categories"

                                Case AttributeTypeInfo.AttributesTypeEnum.Style
                                    Select Case currItemType
                                        Case MyriadItemTypes.Advert
                                            'AdvertCollisions is not user-editable and might get renumbered so import anyway
                                            tableName = "AdvertCollisions"
                                        Case Else
                                            tableName = "Styles"
                                    End Select

                                Case Else
                                    tableName &= attType.ToString & "s"
                            End Select

                            ' For Music with Category, the query becomes "SELECT
                            ' [ItemNumber],[Description],[BackColour] FROM MusicCategories WHERE
                            ' [ItemNumber]>0 ORDER BY ItemNumber".
                            Dim sqlFieldList As String = "[ItemNumber],[Description]"

                            'correct for colour field type
                            Select Case currItemType
                                Case MyriadItemTypes.Advert
                                    'we don't use adverts' colours so skip
                                Case Else
                                    ' BackColour is requested only for non-Style attributes of
                                    ' non-Advert items, which covers every case where it is later
                                    ' read from the row.
                                    If attType <> AttributeTypeInfo.AttributesTypeEnum.Style Then sqlFieldList &= ",[BackColour]"
                            End Select

                            query = $"SELECT {sqlFieldList} FROM {tableName} WHERE [ItemNumber]>0 ORDER BY ItemNumber"

                            'read the data
                            Using sqlCmd As New SqlCommand(query, sqlConn),
                                reader As SqlDataReader = Await sqlCmd.ExecuteReaderAsync()

                                'read the data returned
                                While Await reader.ReadAsync
                                    ' SafeItem is called with 0 as the fallback, and any row whose
                                    ' number isn't above zero is skipped.
                                    Dim itemNum As Integer = SafeItem(Of Integer)(reader, "ItemNumber", 0)
                                    If itemNum > 0 Then

                                        'check out the data
                                        Dim descr As String = SafeItem(reader, "Description", "")

                                        'got a valid Attribute name?
                                        If Not String.IsNullOrWhiteSpace(descr) Then

                                            'already using this name/number?
                                            Dim sa As StationAttribute = ourAttributes.Where(Function(c) c.AttributeNumber = itemNum).FirstOrDefault

                                            If sa Is Nothing Then
                                                'new Attribute name - add it
                                                sa = New StationAttribute(stationId, currItemType, attType, itemNum, descr)

                                                'set the BackColor
                                                If attType <> AttributeTypeInfo.AttributesTypeEnum.Style AndAlso
                                                   (currItemType = MyriadItemTypes.Jingle Or currItemType = MyriadItemTypes.Music) Then
                                                    'some advert colours are really bad
                                                    Dim bckColour As Integer = SafeItem(Of Integer)(reader, "BackColour", -1)
                                                    ' The -1 fallback, or any negative value, leaves
                                                    ' BackColor as the constructor set it. Otherwise
                                                    ' HelperWpf.SetToOaColor converts the integer into
                                                    ' col.
                                                    If bckColour >= 0 Then
                                                        Dim col As New Windows.Media.Color
                                                        HelperWpf.SetToOaColor(col, bckColour)
                                                        sa.BackColor = col
                                                    End If

                                                Else
                                                    'use our usual colour
                                                    sa.BackColor = MyriadDatabase.GetCategoryDefaultColours(currItemType, itemNum)
                                                End If

                                            Else
                                                'this name/number already exists
                                                'update
                                                Dim existingDescr As String = If(sa.Description, "")
                                                ' With merging, an existing "Rock" receiving "Pop"
                                                ' becomes "Rock ('Pop')". On a repeat import, "Pop"
                                                ' is already in the text, so the row is skipped. The
                                                ' containment test is case-insensitive, so an
                                                ' existing "Pop Hits" would also block the suffix
                                                ' "pop".
                                                If mergeDescriptions Then
                                                    'add new info to end of previous description
                                                    Dim suffix As String = $" ('{descr}')"
                                                    If Not existingDescr.IndexOf(descr, StringComparison.InvariantCultureIgnoreCase) >= 0 AndAlso
                                                        Not existingDescr.IndexOf(suffix, StringComparison.InvariantCultureIgnoreCase) > 0 Then
                                                        sa.Description &= suffix
                                                    Else
                                                        ' Continue While moves to the next row without the
                                                        ' write below, so unchanged attributes are not
                                                        ' rewritten.
                                                        Continue While
                                                    End If
                                                Else
                                                    'overwrite previous description only if different
                                                    If Not existingDescr.Equals(descr, StringComparison.InvariantCultureIgnoreCase) Then
                                                        sa.Description = descr
                                                    Else
                                                        Continue While
                                                    End If
                                                End If

                                            End If

                                            'add this to our database
                                            If Not database.WriteStationAttribute(sa, silentMode) Then
                                                ___BRDebug.ExitMethod2(DebugMode.Error, $"failed to write new {sa.AttributeType.ToString} to the database")
                                                Return False
                                            End If
                                        End If
                                    End If
                                End While

                            End Using
                        Next
                    Next

                    'as we might have changed our attributes comparison table - update it!
                    Await database.CacheAllStationAttributesAsync()

                    'we might have imported new items - reset our item counts
                    database.ScheduleStorage.ReadStationsItemCounts(stationId, silentMode)

                    ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
                    Return True

                Catch ex As Exception
                    ___BRDebug.ReportError("reading the attributes (e.g. Categories etc.) from the Myriad v4/SE Database", ex, silentMode)
                    Return False
                End Try

            End Using

        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection to the Myriad v4/SE database '{dbName}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to open v4 db")
            Return False
        End Try
    End Function

End Class
End Namespace
