' Saves timer objects and category records to a SQLite database and reads categories back; each
' method that touches the database opens, uses and closes its own connection from
' GetConnectionADODB. Timers flow from SaveTimers through TimerAddUpdate, which asks
' TimerExistsInDB whether the name is already stored and then calls TimerAdd or TimerUpdate. Both
' of those serialize the whole timer into a blob bound as a parameter and write it in a
' single-statement transaction. Categories take the same check-then-add-or-update path from
' _SaveCategories, which first makes sure the Categories table exists, but they are stored as
' separate text columns with the include list joined by tabs. GetAllCategories reverses that
' encoding into a concurrent dictionary keyed by the uppercased name, and DeleteEvent removes
' Events rows by reference number. Failures are written to WriteMon or the debug log and signalled
' by False, Nothing or enumExistsDB.Error_Occurred; caught exceptions are not rethrown.
Option Explicit On

Imports System.Threading
Imports System.Web.HttpUtility
Imports System.Text
Imports System.Data
Imports System.Data.SQLite
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports System.Linq

Namespace SyvoNia.AlvoTra
Partial Public Class AlvoTrabaseOld

    ''' <summary>
    ''' A null array returns False, while an empty array returns True because there is nothing to
    ''' save. A failing timer does not stop the loop: with three timers where the second fails, all
    ''' three are still attempted and the result is False.
    ''' </summary>
    Private Function SaveTimers(ByRef TT() As clsTIMER) As Boolean
        If TT Is Nothing Then Return False
        If TT.Count < 1 Then Return True

        Dim bRet As Boolean = True

        Try

            For Each TM In TT
                ' Null entries are skipped and do not change the result.
                If TM Is Nothing Then Continue For
                If TimerAddUpdate(TM) = False Then
                    bRet = False
                    fDEBUG_DATABASE("Updating Timer " & TM.TimerName & " in the database FAILED.")
                    WriteMon("Database", "ERROR, Timer " & TM.TimerName & " failed to be updated or added to the database.", "", 0, "HomeSeer", 0, True, 0, 0)
                End If
            Next

            Return bRet
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in SaveTimers: " & ex.Message)
            WriteMon("Database", "ERROR, Exception in SaveTimers: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Performs an upsert keyed on the timer name, choosing insert or update from the existence
    ''' check. If the lookup throws, it is treated like Error_Occurred, so nothing is written and
    ''' the method returns False.
    ''' </summary>
    Private Function TimerAddUpdate(ByRef TMR As clsTIMER) As Boolean
        If TMR Is Nothing Then Return False
        If StringIsNullOrEmpty(TMR.TimerName) Then Return False
        ' Check to see if the timer exists in the DB
        Dim ExistsInDB As enumExistsDB
        fDEBUG_DATABASE("TimerAddUpdate(Timer=" & TMR.TimerName & ")")
        Try
            ExistsInDB = TimerExistsInDB(TMR.TimerName)
        Catch
            ExistsInDB = enumExistsDB.Error_Occurred
        End Try
        If ExistsInDB = enumExistsDB.No Then 'Does not exist, Do Add
            fDEBUG_DATABASE("TimerAddUpdate(Timer=" & TMR.TimerName & ") CALLING ADD")
            Return TimerAdd(TMR)
        ElseIf ExistsInDB = enumExistsDB.Yes Then
            fDEBUG_DATABASE("TimerAddUpdate(Timer=" & TMR.TimerName & ") CALLING UPDATE")
            Return TimerUpdate(TMR)
        Else 'Error occured
            fDEBUG_DATABASE("TimerAddUpdate(Timer=" & TMR.TimerName & ") ERROR GETTING Timer IN THE DATABASE")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Callers reach this through TimerAddUpdate, which has already rejected an empty name and
    ''' confirmed that no row exists.
    ''' </summary>
    Private Function TimerAdd(ByRef TMR As clsTIMER) As Boolean
        If TMR Is Nothing Then Return False
        fDEBUG_DATABASE("TimerAdd(Timer=" & TMR.TimerName & ")")

        Dim rc As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        rc = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        ' GetConnectionADODB returning Nothing is the only signal that no connection could be
        ' opened, so there is nothing to dispose here.
        If rc Is Nothing Then
            Return False
        End If
        Dim tran As SQLiteTransaction = Nothing

        Try
            cmd = rc.CreateCommand
            ' The transaction wraps only the single INSERT. If the method returns before Commit,
            ' the Finally block disposes the uncommitted transaction, and ADO.NET rolls it back.
            tran = rc.BeginTransaction()

            ' The serialized timer is binary, so it travels as a named parameter, while the text
            ' values are built into the SQL through DBTextQ.
            Dim binaryParm As New SQLiteParameter("@ByteArray")
            Dim byteArray() As Byte = Nothing
            If Not SerializeObject(TMR, byteArray) Then
                ' A serialization failure returns before any SQL runs. The Finally block still
                ' disposes the open transaction, command and connection.
                Return False
            End If

            binaryParm.DbType = DbType.Binary
            binaryParm.Value = byteArray

            Dim sSQL As New StringBuilder

            sSQL.Append("INSERT INTO [Timers] (")
            sSQL.Append("[TimerNameUCASE],")
            sSQL.Append("[TimerName],")
            sSQL.Append("[object_version],")
            sSQL.Append("[object_data]")
            sSQL.Append(") VALUES (")
            ' The trimmed, uppercased name is the lookup key that TimerUpdate's WHERE clause
            ' matches. For example, a timer named " Porch " is stored as "PORCH" with display name
            ' "Porch".
            sSQL.Append(DBTextQ(TMR.TimerName.Trim.ToUpper) & ",")
            sSQL.Append(DBTextQ(TMR.TimerName.Trim) & ",")
            sSQL.Append(TMR.Version.ToString(P) & ",")
            sSQL.Append("@ByteArray")
            sSQL.Append(");")


            cmd.CommandText = sSQL.ToString
            cmd.Parameters.Add(binaryParm)
            cmd.ExecuteNonQuery()
            tran.Commit()

            Return True
        Catch ex As SQLiteException
            WriteMon("Error", "SQL Exception adding Timer record to the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception adding Timer record to the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Finally
            ' This cleanup also runs on the early return after a failed serialization, not only
            ' after exceptions.
            If tran IsNot Nothing Then tran.Dispose()
            If cmd IsNot Nothing Then cmd.Dispose()
            rc.Close()
            rc.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Rewrites every column of the row whose key equals the trimmed, uppercased name, so lookups
    ''' ignore case and surrounding spaces. ExecuteNonQuery's row count is not checked, so a
    ''' statement that matches no row still returns True.
    ''' </summary>
    Private Function TimerUpdate(ByRef TMR As clsTIMER) As Boolean
        If TMR Is Nothing Then Return False
        If StringIsNullOrEmpty(TMR.TimerName) Then Return False
        fDEBUG_DATABASE("TimerUpdate(Timer=" & TMR.TimerName & ")")
        Dim cmd As SQLiteCommand = Nothing
        Dim rc As SQLiteConnection = Nothing
        rc = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        If rc Is Nothing Then
            Return False
        End If
        Dim tran As SQLiteTransaction = Nothing

        Try
            cmd = rc.CreateCommand
            tran = rc.BeginTransaction()

            ' The blob is bound the same way as in TimerAdd, so both paths store the same
            ' serialized form.
            Dim binaryParm As New SQLiteParameter("@ByteArray")
            Dim byteArray() As Byte = Nothing
            If Not SerializeObject(TMR, byteArray) Then
                Return False
            End If

            binaryParm.DbType = DbType.Binary
            binaryParm.Value = byteArray

            Dim sSQL As New StringBuilder

            sSQL.Append("UPDATE [Timers] SET ")
            sSQL.Append("[TimerNameUCASE]=")
            sSQL.Append(DBTextQ(TMR.TimerName.Trim.ToUpper) & ",")
            sSQL.Append("[TimerName]=")
            sSQL.Append(DBTextQ(TMR.TimerName.Trim) & ",")
            sSQL.Append("[object_version]=")
            sSQL.Append(TMR.Version.ToString(P) & ",")
            sSQL.Append("[object_data]=@ByteArray")

            ' Because the key is rebuilt from the current name, only changes of case or spacing
            ' update the same row. Any other name change makes the existence check answer No,
            ' which leads to an insert.
            sSQL.Append(" WHERE [TimerNameUCASE]=" & DBTextQ(TMR.TimerName.Trim.ToUpper))
            sSQL.Append(";")


            cmd.CommandText = sSQL.ToString
            cmd.Parameters.Add(binaryParm)
            cmd.ExecuteNonQuery()
            tran.Commit()

            Return True
        Catch ex As SQLiteException
            WriteMon("Error", "SQL Exception updating Timer record in the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception updating Timer record in the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Finally
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            rc.Close()
        End Try

    End Function
    ''' <summary>
    ''' Reads every Categories row and matches columns by their exact names. Returns Nothing when no
    ''' connection is available, when the table has no rows, or on any exception, so callers cannot
    ''' tell an empty table from a failure.
    ''' </summary>
    Private Function GetAllCategories() As ConcurrentDictionary(Of String, clsCategoryManager.category)
        Dim rc As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim r As SQLiteDataReader = Nothing

        rc = GetConnectionADODB(DBOpenMode.Read, "")
        If rc Is Nothing Then
            Return Nothing
        End If

        Try
            Dim categoriesConcurrent As New ConcurrentDictionary(Of String, clsCategoryManager.category)
            Dim newCategory As clsCategoryManager.category
            Dim sTmp As String
            Dim bytArray() As Byte = Nothing

            cmd = rc.CreateCommand
            cmd.CommandText = "select * from Categories"
            r = cmd.ExecuteReader()

            ' An empty table yields Nothing here, not an empty dictionary.
            If r.HasRows Then
                Do While r.Read()
                    ' Resetting the value for each row means a row without a Name column stays
                    ' empty and is skipped, instead of reusing the previous row's name.
                    sTmp = ""
                    For i As Integer = 0 To r.FieldCount - 1
                        Dim sKey As String = r.GetName(i)
                        If sKey = "Name" Then ReadDB(sTmp, r, i)
                    Next
                    ' The first pass over the columns only decides whether the row has a usable
                    ' name. Nameless rows are dropped before any category object is built.
                    If StringIsNullOrEmpty(sTmp) Then Continue Do

                    newCategory = New clsCategoryManager.category
                    For i As Integer = 0 To r.FieldCount - 1
                        Dim sKey As String = r.GetName(i)
                        Select Case sKey
                            Case "Name"
                                ReadDB(sTmp, r, i)
                                If Not StringIsNullOrEmpty(sTmp) Then
                                    newCategory.Name = sTmp
                                Else
                                    newCategory.Name = "Unknown"
                                End If
                            ' Visual Basic Select Case has no fall-through, so ImplicitList here,
                            ' and ExplicitExcludeList below, are matched and deliberately ignored
                            ' rather than parsed as the include list.
                            Case "ImplicitList"
                            Case "guid"
                                ReadDB(sTmp, r, i)
                                If Not StringIsNullOrEmpty(sTmp) Then newCategory.guid = sTmp
                            Case "image"
                                ReadDB(sTmp, r, i)
                                If Not StringIsNullOrEmpty(sTmp) Then newCategory.image = sTmp
                            Case "ExplicitExcludeList"
                            Case "ExplicitIncludeList"
                                ReadDB(sTmp, r, i)
                                If Not StringIsNullOrEmpty(sTmp) Then
                                    ' The include list is stored as tab-separated integers, which
                                    ' is the format CategoryAdd and CategoryUpdate write. For
                                    ' example, "3<tab>17<tab><tab>42" yields 3, 17 and 42; an
                                    ' empty token is skipped, and a token CInt cannot convert is
                                    ' silently dropped by the empty Catch.
                                    Dim ints() As String = sTmp.Split(vbTab)
                                    For Each num As String In ints
                                        If Not StringIsNullOrEmpty(num) Then
                                            Try
                                                newCategory.ExplicitIncludeList.Add(CInt(num))
                                            Catch
                                            End Try
                                        End If
                                    Next
                                End If
                            ' misc and misc2 are read, but their values are discarded.
                            Case "misc"
                                ReadDB(sTmp, r, i)
                            Case "misc2"
                                ReadDB(sTmp, r, i)
                        End Select
                    Next
                    Try
                        ' TryAdd returns False instead of throwing on a duplicate key. When two
                        ' rows share a name that differs only in case, the first row read is kept
                        ' and the later one is dropped.
                        categoriesConcurrent.TryAdd(newCategory.Name.ToUpper, newCategory)
                    Catch
                    End Try
                Loop
                r.Close()
                Return categoriesConcurrent
            End If
            r.Close()
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            cmd.Dispose()
            rc.Close()
            rc.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' An empty name returns Error_Occurred rather than No, so CategoryAddUpdate writes nothing for
    ''' it. Only the presence of a matching row matters, which is why LIMIT 1 is enough.
    ''' </summary>
    Private Function CategoryExistsInDB(ByVal CategoryName As String) As enumExistsDB
        If StringIsNullOrEmpty(CategoryName) Then Return enumExistsDB.Error_Occurred
        Dim rc As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim r As SQLiteDataReader = Nothing
        rc = GetConnectionADODB(DBOpenMode.Read, "")
        If rc Is Nothing Then
            Return enumExistsDB.Error_Occurred
        End If
        Try
            cmd = rc.CreateCommand
            cmd.CommandText = "SELECT * from Categories WHERE NameUCASE = " & DBTextQ(CategoryName.Trim.ToUpper) & " LIMIT 1"
            r = cmd.ExecuteReader()
            If r.HasRows Then
                r.Close()
                Return enumExistsDB.Yes
            Else
                r.Close()
                Return enumExistsDB.No
            End If
        Catch
            ' Any failure is treated as unknown, including a missing Categories table; that case
            ' is why _SaveCategories creates the table first.
            Return enumExistsDB.Error_Occurred
        Finally
            cmd.Dispose()
            rc.Close()
            rc.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' The table check runs first because querying a missing Categories table would throw, the
    ''' lookup would report Error_Occurred, and nothing would be saved. Every category in
    ''' gCategories.AllCategories is attempted even after a failure; the result is True only if all
    ''' succeed, including when the collection is empty. Rows for categories no longer in the
    ''' collection are left in the table.
    ''' </summary>
    Private Function _SaveCategories() As Boolean
        CheckCreateCategoriesTable()

        Dim bRet As Boolean = True
        For Each kvp As KeyValuePair(Of String, clsCategoryManager.category) In gCategories.AllCategories
            If Not CategoryAddUpdate(kvp.Value) Then bRet = False
        Next

        Return bRet
    End Function
    ''' <summary>
    ''' Uses the same check-then-add-or-update pattern as TimerAddUpdate. The key is the trimmed,
    ''' uppercased name that CategoryExistsInDB also queries.
    ''' </summary>
    Private Function CategoryAddUpdate(ByVal Category As clsCategoryManager.category) As Boolean
        If StringIsNullOrEmpty(Category.Name) Then Return False
        ' Check to see if the category exists in the DB
        Dim ExistsInDB As enumExistsDB
        Try
            ExistsInDB = CategoryExistsInDB(Category.Name)
        Catch
            ExistsInDB = enumExistsDB.Error_Occurred
        End Try
        If ExistsInDB = enumExistsDB.No Then 'Does not exist, Do Add
            Return CategoryAdd(Category)
        ElseIf ExistsInDB = enumExistsDB.Yes Then
            Return CategoryUpdate(Category)
        Else 'Error occured
            Return False
        End If

    End Function
    ''' <summary>
    ''' Rewrites the name, guid, image and include list of the row matching the uppercased name, and
    ''' leaves misc and misc2 untouched. guid and image must be non-Nothing strings, because a
    ''' Nothing value makes Trim throw; the general handler then logs the error and returns False.
    ''' </summary>
    Private Function CategoryUpdate(ByRef Category As clsCategoryManager.category) As Boolean
        If Category Is Nothing Then Return False
        If StringIsNullOrEmpty(Category.Name) Then Return False
        Dim cmd As SQLiteCommand = Nothing
        Dim rc As SQLiteConnection = Nothing
        rc = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        If rc Is Nothing Then
            Return False
        End If
        Dim tran As SQLiteTransaction = Nothing

        Try
            cmd = rc.CreateCommand
            tran = rc.BeginTransaction()

            Dim sSQL As New StringBuilder

            sSQL.Append("UPDATE [Categories] SET ")
            sSQL.Append("[NameUCASE]=")
            sSQL.Append(DBTextQ(Category.Name.Trim.ToUpper) & ",")
            sSQL.Append("[Name]=")
            sSQL.Append(DBTextQ(Category.Name.Trim) & ",")
            sSQL.Append("[guid]=")
            sSQL.Append(DBTextQ(Category.guid.Trim) & ",")

            sSQL.Append("[image]=")
            sSQL.Append(DBTextQ(Category.image.Trim) & ",")
            sSQL.Append("[ExplicitIncludeList]=")
            ' Joins the include list with tabs, the format GetAllCategories splits. For example,
            ' {3, 17} becomes "3<tab>17", and an empty list becomes an empty string.
            sSQL.Append(DBTextQ(String.Join(vbTab, Category.ExplicitIncludeList.ToList)))

            sSQL.Append(" WHERE [NameUCASE]=" & DBTextQ(Category.Name.Trim.ToUpper))
            sSQL.Append(";")

            cmd.CommandText = sSQL.ToString
            cmd.ExecuteNonQuery()
            tran.Commit()

            Return True
        Catch ex As SQLiteException
            WriteMon("Error", "SQL Exception updating Category record in the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception updating Category record in the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Finally
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            rc.Close()
        End Try

    End Function
    ''' <summary>
    ''' Inserts a new row whose ID is assigned by the AUTOINCREMENT column. misc and misc2 are set
    ''' to empty text, while ImplicitList and ExplicitExcludeList are not listed and stay NULL.
    ''' </summary>
    Private Function CategoryAdd(ByRef Category As clsCategoryManager.category) As Boolean
        If Category Is Nothing Then Return False
        Dim cmd As SQLiteCommand = Nothing
        Dim rc As SQLiteConnection = Nothing
        rc = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        If rc Is Nothing Then
            Return False
        End If
        Dim tran As SQLiteTransaction = Nothing

        Try
            cmd = rc.CreateCommand
            tran = rc.BeginTransaction()


            Dim sSQL As New StringBuilder

            sSQL.Append("INSERT INTO [Categories] (")
            sSQL.Append("[NameUCASE],")
            sSQL.Append("[Name],")
            sSQL.Append("[guid],")
            sSQL.Append("[image],")
            sSQL.Append("[ExplicitIncludeList],")
            sSQL.Append("[misc],")
            sSQL.Append("[misc2]")
            sSQL.Append(") VALUES (")
            sSQL.Append(DBTextQ(Category.Name.Trim.ToUpper) & ",")
            sSQL.Append(DBTextQ(Category.Name.Trim) & ",")
            sSQL.Append(DBTextQ(Category.guid.Trim) & ",")

            sSQL.Append(DBTextQ(Category.image.Trim) & ",")
            sSQL.Append(DBTextQ(String.Join(vbTab, Category.ExplicitIncludeList.ToList)) & ",")
            sSQL.Append(DBTextQ("") & ",")
            sSQL.Append(DBTextQ(""))

            sSQL.Append(");")

            cmd.CommandText = sSQL.ToString
            cmd.ExecuteNonQuery()
            tran.Commit()

            Return True
        Catch ex As SQLiteException
            WriteMon("Error", "SQL Exception adding Category record to the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception adding Category record to the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Finally
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            rc.Close()
            rc.Dispose()
        End Try

    End Function
    Private Sub CheckCreateCategoriesTable()
        Dim cmd As SQLiteCommand = Nothing
        Dim rc As SQLiteConnection = Nothing
        Dim sSQL As String
        Dim r As SQLiteDataReader = Nothing
        Dim bTableNotExist As Boolean = True

        rc = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        Try

            cmd = rc.CreateCommand
            ' sqlite_master lists the database's schema objects; filtering on type='table' finds
            ' only a table with this exact name.
            sSQL = "SELECT name FROM sqlite_master WHERE type='table' AND name='Categories';"
            cmd.CommandText = sSQL
            r = cmd.ExecuteReader()
            If r.HasRows Then
                Do While r.Read()
                    Dim b = r.Item("name")
                    If b = "Categories" Then bTableNotExist = False
                Loop
            End If
        Catch ex As Exception
        Finally
            If r IsNot Nothing Then r.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            If rc IsNot Nothing Then
                rc.Close()
                rc.Dispose()
            End If
        End Try

        ' If the lookup threw, the flag is still True and creation is attempted anyway. Any error
        ' from CREATE TABLE is logged.
        If bTableNotExist Then
            'The table does not exist, create it...
            rc = GetConnectionADODB(DBOpenMode.ReadWrite, "")
            ' The columns created here are the ones CategoryAdd inserts and GetAllCategories
            ' switches on, so renaming a column requires changing all three methods together.
            Try

                Dim sSQLU As String = ""
                sSQLU = "CREATE TABLE [Categories] ("
                sSQLU &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
                sSQLU &= "[NameUCASE] text,"
                sSQLU &= "[Name] text,"
                sSQLU &= "[guid] text,"
                sSQLU &= "[image] text,"
                sSQLU &= "[ImplicitList] text,"
                sSQLU &= "[ExplicitExcludeList] text,"
                sSQLU &= "[ExplicitIncludeList] text,"
                sSQLU &= "[misc] text,"
                sSQLU &= "[misc2] text"
                sSQLU &= ");"

                cmd = rc.CreateCommand
                cmd.CommandText = sSQLU
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                WriteMon("Error", "Exception creating Categories table in the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Finally
                If r IsNot Nothing Then r.Close()
                If cmd IsNot Nothing Then cmd.Dispose()
                If rc IsNot Nothing Then
                    rc.Close()
                    rc.Dispose()
                End If
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Deletes every Events row carrying the given reference, without a transaction. The
    ''' statement's row count is not checked, so a reference with no matching rows still returns
    ''' True.
    ''' </summary>
    Private Function DeleteEvent(ByVal evref As Integer) As Boolean
        ' gDebug is treated as a bit mask. For example, 257 And 256 gives 256, so the message is
        ' logged, while 255 And 256 gives 0, so it is skipped.
        If (gDebug And 256) = 256 Then WriteDebugLog("DeleteEvent(Ref=" & evref.ToString() & ")", 256, False, False, False, False, False)
        Dim rc As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        rc = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        If rc Is Nothing Then
            Return False
        End If
        Dim tableName As String = "(Nothing)"
        Try
            cmd = rc.CreateCommand
            ' The table name is set before the statement runs so that any error message says which
            ' table the delete was attempting.
            tableName = "Events"
            ' evref is an Integer, so it is embedded directly in the SQL without quoting.
            cmd.CommandText = "DELETE from Events where evref = " & evref.ToString(P)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            WriteMon("Error", "Delete Event (" & tableName & ") Error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Finally
            cmd.Dispose()
            rc.Close()
            rc.Dispose()
        End Try

    End Function

End Class
End Namespace
