' Stores contact categories as a tree in the ContactCategories table and reads them back. Writing
' walks a category depth-first: a reference of 0 means a new row, a positive reference updates the
' existing row, and a negative one writes nothing for that node. Each parent is written before its
' children so they pick up its reference. Reading loads every row into a DataTable and builds the
' tree under a root that is never stored in the table. A second reader looks up a single
' description by reference.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5

Partial Public Class DirectoryDatabase
  Implements INotifyPropertyChanged

#Region "reading"


  ''' <summary>
  ''' Recursive writer for one category and its subtree, sharing the caller's open connection;
  ''' exceptions propagate to the caller.
  ''' </summary>
  Private Async Function WriteCategoryToDatabaseAsync(conn As SqlConnection,
                                                      theCategory As Category,
                                                      silentMode As Boolean) As Task

    Dim writeCmd As SqlCommand

    Try

      ' A negative reference skips only this node's own insert or update; the loop after the If
      ' still writes its children.
      If theCategory.Reference <= -1 Then
        '--- do nothing

      ElseIf theCategory.Reference = 0 Then

        '--- we need to get the next reference
        Dim refCmd = New SqlCommand("SELECT ISNULL(MAX([Reference]), 0) + 1 FROM [ContactCategories]", conn)
        Dim nextRef As Integer

        Try
          ' ISNULL makes an empty table yield 1; if the highest existing reference is 7, the new
          ' row gets 8.
          nextRef = CType(Await refCmd.ExecuteScalarAsync, Integer)
        Finally
          If refCmd IsNot Nothing Then
            refCmd.Dispose()
          End If
        End Try

        '--- update the table with the record
        Const SQL = "INSERT INTO [ContactCategories] ([Reference],[ParentReference],[SortKey],[Description])" &
                    " VALUES (@Reference, @ParentReference, @SortKey, @Description)"

        writeCmd = New SqlCommand(SQL, conn)

        Try
          writeCmd.Parameters.AddWithValue("@Reference", nextRef)
          writeCmd.Parameters.AddWithValue("@ParentReference", theCategory.ParentReference)
          writeCmd.Parameters.AddWithValue("@SortKey", theCategory.SortKey)
          writeCmd.Parameters.AddWithValue("@Description", theCategory.Description)

          Await DatabaseFn.ExecuteNonQueryRetryAsync(writeCmd, 5, 250)
        Finally
          If writeCmd IsNot Nothing Then writeCmd.Dispose()
        End Try

        '--- set this entry to point to its parent for any children.
        For Each childCat In theCategory.Categories
          ' Children are re-pointed before they are recursed into, so their own insert or update
          ' saves nextRef as ParentReference.
          childCat.ParentReference = nextRef
        Next

        ' Storing the new reference back on the object means a later write of the same category
        ' updates the row instead of inserting a duplicate.
        theCategory.Reference = nextRef

        MetricsWatcher.TrackEvent("CategoryCreated")

      Else

        '--- set each category to its parent
        '********************************************************************************
        Const UPDATE_SQL = "UPDATE [ContactCategories] SET Description = @Description, ParentReference = @ParentReference, SortKey = @SortKey WHERE Reference = @Reference"

        writeCmd = New SqlCommand(UPDATE_SQL, conn)

        Try
          writeCmd.Parameters.AddWithValue("@Reference", theCategory.Reference)
          writeCmd.Parameters.AddWithValue("@ParentReference", theCategory.ParentReference)
          writeCmd.Parameters.AddWithValue("@SortKey", theCategory.SortKey)
          writeCmd.Parameters.AddWithValue("@description", theCategory.Description)

          Await writeCmd.ExecuteNonQueryAsync

        Finally
          If writeCmd IsNot Nothing Then writeCmd.Dispose()
        End Try

        MetricsWatcher.TrackEvent("CategoryEdited")

      End If

      '--- do the children afterwards
      For Each childCat In theCategory.Categories
        ' Parents are always written before children, so a child's ParentReference is known by the
        ' time its row is written.
        Await WriteCategoryToDatabaseAsync(conn, childCat, silentMode)
      Next

    Catch ex As Exception
      Throw
    End Try

  End Function


  ''' ----------------------------------------------------------------------------------------------------
  ''' <summary>
  ''' Gets the contacts categories as a list of <see cref="Category"/>
  ''' </summary>
  ''' <param name="silentMode">Pass true to suppress UI error messages.</param>
  ''' ----------------------------------------------------------------------------------------------------
  Public Async Function ReadContactCategoriesAsync(silentMode As Boolean) As Task(Of List(Of Category))

    ___DortaNex.EnterMethod2(DebugMode.Normal, "", "ReadContactCategoriesAsync", "D:\Developer\Repos\Directory5\Directory5\Database\DirectoryDatabase.vb", 6560)

    ' The root exists only in memory; its Reference of 0 matches the 0 passed to
    ' FillCategoriesFromDataTableEx.
    Dim rootCategory As New Category

    With rootCategory
      .Reference = 0
      .ParentReference = 0
      .Description = ROOT_CATEGORY_DESC
      .IsExpanded = True
    End With

    Try

      Try

        Using conn = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

          Using dt As New DataTable

            Using cmd = New SqlCommand("SELECT * FROM [ContactCategories] ORDER BY [ParentReference],[Description]", conn)
              ' All rows arrive in one read, ordered by ParentReference and then Description,
              ' before the tree is built from the DataTable.
              dt.Load(Await cmd.ExecuteReaderAsync())
            End Using

            FillCategoriesFromDataTableEx(dt, rootCategory, 0)

          End Using

        End Using

      Catch ex As Exception
        ___DortaNex.Append(String.Format("Failed to contact categories : {0}", ex.Message), DebugMode.Normal, DebugIndent.None)
        ' The failure is logged and rethrown, unlike ReadCategoryNameAsync, which swallows errors.
        Throw
      End Try

    Finally
      ' Placing the exit log in Finally records it on both success and failure.
      ___DortaNex.ExitMethod2(DebugMode.Normal, "", "ReadContactCategoriesAsync", "D:\Developer\Repos\Directory5\Directory5\Database\DirectoryDatabase.vb", 6601)
    End Try

    ' The root itself is not returned, only its direct children, copied into a new list.
    Return rootCategory.Categories.ToList

  End Function

  ''' ----------------------------------------------------------------------------------------------------
  Public Async Function ReadCategoryNameAsync(reference As Integer) As Task(Of String)

    ___DortaNex.EnterMethod2(DebugMode.Normal, "", "ReadCategoryNameAsync", "D:\Developer\Repos\Directory5\Directory5\Database\DirectoryDatabase.vb", 6650)

    Dim catName = ""

    Try

      ' This lookup always passes False for silentMode.
      Dim conn = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, False)

      Using conn

        Dim command = ("SELECT [Description] FROM [ContactCategories] WHERE [Reference] = @Ref")

        Using cmd = New SqlCommand(command, conn)

          cmd.Parameters.AddWithValue("@Ref", reference)
          Using dataReader = Await DatabaseFn.ExecuteReaderRetryAsync(cmd, 5, 250)
            If Await dataReader.ReadAsync() Then
              ' Concatenating with an empty string turns a database null into an empty string.
              catName = dataReader("Description") & ""
            End If
          End Using

        End Using

      End Using

    Catch ex As Exception
      ' The error is logged and swallowed, so callers get an empty name both when the reference is
      ' missing and when the query fails.
      ___DortaNex.AppendException(___DortaNex.DebugMode, ex)
    End Try

    ___DortaNex.ExitMethod2(DebugMode.Normal, "", "ReadCategoryNameAsync", "D:\Developer\Repos\Directory5\Directory5\Database\DirectoryDatabase.vb", 6671)

    Return catName

  End Function

  ''----------------------------------------------------------------------------------------------------
#End Region


End Class
