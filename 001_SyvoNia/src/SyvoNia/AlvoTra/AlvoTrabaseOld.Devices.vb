' Converts devices to and from their stored form and keeps the Devices table in step with them.
' DBStoreToDeviceV2 rebuilds a DeviceClass from a clsDBStoreV2 one key at a time. DeviceAdd and
' DeviceUpdate work in the other direction: they turn the device into a store through
' DeviceToDBStoreV2, serialize it, and write it as a blob next to plain searchable columns. Both
' writers can run inside a caller's command and transaction for bulk work, or open, commit and
' close their own connection when passed Nothing. DeleteDevice removes a row by ref on its own
' connection.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Data.SQLite
Imports System.Runtime.CompilerServices
Imports System.Text
Imports Scheduler
Imports System.Data.Common
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums

Namespace SyvoNia.AlvoTra


    Partial Public Class AlvoTrabaseOld


        ''' <summary>
        ''' Rebuilds a device by walking every named key in the store and copying its value into the
        ''' matching property. Keys match case-insensitively because both sides of each Case are
        ''' lowered, so "hsref" and "HSRef" reach the same branch. Returns Nothing for a null store,
        ''' a missing key list, fewer than 8 keys, or an error outside the per-key handling.
        ''' </summary>
        Private Function DBStoreToDeviceV2(ByRef DBS As clsDBStoreV2) As DeviceClass
            If DBS Is Nothing Then Return Nothing

            ' Holds the key being processed so the outer handler can report where it failed; it
            ' starts as a marker meaning the key-list fetch itself.
            Dim NamedKeys As String = ""
            Dim RetVal As DeviceClass
            RetVal = New Scheduler.Classes.DeviceClass

            Dim names() As String = Nothing
            Try
                NamedKeys = "(DBStore Keys)"
                names = DBS.GetNamedKeys
                If names Is Nothing Then
                    WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)")
                    fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)")
                    Return Nothing
                End If
                ' Stores with fewer than 8 named keys are treated as damaged and are not partly
                ' restored; for example, a store holding only 5 keys returns Nothing and no device
                ' is built.
                If (names.Length < 8) Then
                    WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & names.Length.ToString & ")")
                    fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & names.Length.ToString & ")")
                    Return Nothing
                End If
                ' Properties are filled in whatever order the store lists its keys, so no property
                ' may depend on another having been set first.
                For Each key As String In names
                    NamedKeys = key
                    ' Each key has its own handler, so a failed cast on one value logs a data-loss
                    ' message and the loop moves on; the device is still returned with every other
                    ' key restored.
                    Try
                        Select Case key.ToLower
                            Case "HSRef".ToLower
                                RetVal.HSRef = DBS.GetNamed(key)
                            Case "HSName".ToLower
                                RetVal.HSName = CStr(DBS.GetNamed(key))
                            Case "HSAddress".ToLower
                                RetVal.HSAddress = CStr(DBS.GetNamed(key))
                            Case "HSCode".ToLower
                                RetVal.HSCode = CStr(DBS.GetNamed(key))
                            Case "HSInterface".ToLower
                                RetVal.HSInterface = CStr(DBS.GetNamed(key))
                            Case "HSInterfaceInstance".ToLower
                                RetVal.HSInterfaceInstance = CStr(DBS.GetNamed(key))
                            Case "HSLocation".ToLower
                                RetVal.HSLocation = CStr(DBS.GetNamed(key))
                            Case "HSLocation2".ToLower
                                RetVal.HSLocation2 = CStr(DBS.GetNamed(key))
                            Case "Misc".ToLower
                                RetVal.Misc = DBS.GetNamed(key)
                            Case "HSPlugExtraData".ToLower
                                ' When ObjectVer is above 100, extra data is read as
                                ' clsPlugExtraDataV2 and copied entry by entry into the device's
                                ' own extra-data object. At 100 or below, the stored object is
                                ' cast and assigned whole, replacing the device's object.
                                If ObjectVer > 100.0 Then
                                    Dim edV2 = CType(DBS.GetNamed(key), clsPlugExtraDataV2)
                                    If edV2 IsNot Nothing Then
                                        Dim NamedItems() = edV2.GetNamedKeys
                                        Dim UnNamedItems() As Object
                                        If NamedItems IsNot Nothing Then
                                            ' Clearing happens only when the V2 store has a named
                                            ' list; the unnamed items below are added in either
                                            ' case.
                                            RetVal.HSPlugExtraData.ClearAllNamed(True)
                                            RetVal.HSPlugExtraData.ClearAllUnNamed(True)
                                            For x = 0 To NamedItems.Count - 1
                                                RetVal.HSPlugExtraData.AddNamed(NamedItems(x), edV2.GetNamed(NamedItems(x)))
                                            Next
                                        End If
                                        UnNamedItems = edV2.GetAllUnNamed
                                        If UnNamedItems IsNot Nothing Then
                                            For x = 0 To UnNamedItems.Count - 1
                                                RetVal.HSPlugExtraData.AddUnNamed(UnNamedItems(x))
                                            Next
                                        End If
                                    End If
                                Else
                                    RetVal.HSPlugExtraData = CType(DBS.GetNamed(key), PlugExtraData.clsPlugExtraData)
                                End If
                            Case "HSAdditionalDisplayData".ToLower
                                RetVal.HSAdditionalDisplayData = CType(DBS.GetNamed(key), String())
                            Case "HSAssociatedDevices".ToLower
                                Dim list = CType(DBS.GetNamed(key), Integer())
                                ' Only refs above zero are added: a stored list of 5, 0, -1 and 12
                                ' associates devices 5 and 12 and skips the other two.
                                If list IsNot Nothing AndAlso list.Length > 0 Then
                                    For Each devRef In list
                                        If devRef > 0 Then RetVal.HSAssociatedDevice_Add(devRef)
                                    Next
                                End If
                            Case "HSAttention".ToLower
                                RetVal.HSAttention = CStr(DBS.GetNamed(key))
                            Case "HSButtons".ToLower
                                RetVal.HSButtons = CStr(DBS.GetNamed(key))
                            Case "HSCan_Dim".ToLower
                                RetVal.HSCan_Dim = CBool(DBS.GetNamed(key))
                            Case "HSDevice_Type_String".ToLower
                                RetVal.HSDevice_Type_String = CStr(DBS.GetNamed(key))
                            Case "HSDeviceType".ToLower
                                RetVal.HSDeviceType = CType(DBS.GetNamed(key), DeviceTypeInfo_m.DeviceTypeInfo)
                            Case "HSdevString".ToLower
                                RetVal.HSdevString = CStr(DBS.GetNamed(key))
                            Case "HSdevValue".ToLower
                                RetVal.HSdevValue = CDbl(DBS.GetNamed(key))
                            Case "HSImage".ToLower
                                RetVal.HSImage = CStr(DBS.GetNamed(key))
                            Case "HSImageLarge".ToLower
                                RetVal.HSImageLarge = CStr(DBS.GetNamed(key))
                            Case "HSLast_Change".ToLower
                                RetVal.HSLast_Change = CDate(DBS.GetNamed(key))
                            Case "HSRelationship".ToLower
                                RetVal.HSRelationship = CType(DBS.GetNamed(key), eRelationship)
                            Case "HSScaleText".ToLower
                                RetVal.HSScaleText = CStr(DBS.GetNamed(key))
                            Case "HSScriptFunc".ToLower
                                RetVal.HSScriptFunc = CStr(DBS.GetNamed(key))
                            Case "HSScriptName".ToLower
                                RetVal.HSScriptName = CStr(DBS.GetNamed(key))
                            Case "HSStatus_Support".ToLower
                                RetVal.HSStatus_Support = CBool(DBS.GetNamed(key))
                            Case "HSStringSelected".ToLower
                                RetVal.HSStringSelected = DBS.GetNamed(key)
                            Case "HSUserNote".ToLower
                                RetVal.HSUserNote = CStr(DBS.GetNamed(key))
                            Case "HSUserAccess".ToLower
                                RetVal.HSUserAccess = CStr(DBS.GetNamed(key))
                            Case "ButtonScripts".ToLower
                                RetVal.ButtonScripts = CType(DBS.GetNamed(key), Hashtable)
                            Case "InvalidValue".ToLower
                                RetVal.InvalidValue = CBool(DBS.GetNamed(key))
                            Case "NEW_InvalidValue".ToLower
                                RetVal.NEW_InvalidValue = CBool(DBS.GetNamed(key))
                            Case "NewDevString".ToLower
                                RetVal.NewDevString = DBS.GetNamed(key)
                            Case "NewDevValue".ToLower
                                RetVal.NewDevValue = CDbl(DBS.GetNamed(key))
                            Case "SettingChanged_Time".ToLower
                                RetVal.SettingChanged_Time = CDate(DBS.GetNamed(key))
                            Case "VGPairs".ToLower
                                RetVal.VGPairs = CType(DBS.GetNamed(key), Classes.clsVGPairs)
                            Case "VSPairs".ToLower
                                RetVal.VSPairs = CType(DBS.GetNamed(key), Classes.clsVSPairs)
                            Case "HSLinkedDevice".ToLower
                                RetVal.HSLinkedDevice = DBS.GetNamed(key)
                            Case "HSVoiceCommand".ToLower
                                RetVal.HSVoiceCommand = DBS.GetNamed(key)
                            ' Keys not listed here are reported and dropped, so a store carrying
                            ' extra fields still restores, minus those fields.
                            Case Else
                                WriteMon("Warning", "Unhandled data object in DBStore will NOT be moved into the device: " & key)
                                fDEBUG_DATABASE("Unhandled data object in DBStore will NOT be moved into the device: " & key)
                        End Select
                    Catch Ex As Exception
                        ' HSRef appears in the message only if an earlier key in this loop has
                        ' already set it above zero.
                        If RetVal IsNot Nothing AndAlso RetVal.HSRef > 0 Then
                            WriteMon("Error", "Data loss: Restoring " & key & " from DBStore to device, Ref=" & RetVal.HSRef.ToString & ", Ex=" & Ex.Message)
                            fDEBUG_DATABASE("Data loss: Restoring " & key & " from DBStore to device, Ref=" & RetVal.HSRef.ToString & ", Ex=" & Ex.Message)
                        Else
                            WriteMon("Error", "Data loss: Restoring " & key & " from DBStore to device, Ex=" & Ex.Message)
                            fDEBUG_DATABASE("Data loss: Restoring " & key & " from DBStore to device, Ex=" & Ex.Message)
                        End If
                    End Try
                Next
            Catch ex As Exception
                ' Reached only for failures outside the per-key handlers, such as fetching the key
                ' list; NamedKeys then names the last key that was started.
                fDEBUG_DATABASE("Exception putting critical information (" & NamedKeys & ") into DBStore object: " & ex.Message)
                WriteMon("Error", "Exception putting critical information (" & NamedKeys & ") into DBStore object: " & ex.Message)
                Return Nothing
            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' Adds a device to the database.
        ''' </summary>
        ''' <param name="dv">The device.</param>
        ''' <param name="SQLcommand">An SQL Command object to be used (generally supplied by code adding a large number of devices at once). leave empty to use this function to open and close the connection it's self.</param>
        ''' <returns>True/False based on success. If SQLcommand is empty, commit is also executed on success.</returns>
        Private Function DeviceAdd(ByRef dv As DeviceClass, ByRef SQLcommand As SQLiteCommand) As Boolean
            ' A null device is rejected before any connection is opened.
            If dv Is Nothing Then Return False
            Dim refno As Integer
            Dim SQLconnection As SQLiteConnection = Nothing
            Dim Transaction As SQLiteTransaction = Nothing
            Dim Simplified As Boolean = False
            ' Passing Nothing selects self-managed mode: this call opens a read-write connection,
            ' its own transaction and command, commits on success, and disposes all of them in
            ' Finally. With a supplied command, nothing is committed or disposed, and the caller's
            ' transaction stays in charge.
            If SQLcommand Is Nothing Then
                Simplified = True
                SQLconnection = GetConnectionADODB(DBOpenMode.ReadWrite)
                If SQLconnection Is Nothing Then Return False
            End If

            Try


                refno = dv.HSRef
                If Simplified Then
                    ' Because SQLcommand is ByRef, the command created here is also assigned to
                    ' the caller's variable, which Finally has disposed by the time the call
                    ' returns.
                    SQLcommand = SQLconnection.CreateCommand
                    Transaction = SQLconnection.BeginTransaction
                End If
                Dim Data_Parameter As New System.Data.SQLite.SQLiteParameter("@ByteArray")
                Dim Data_ByteArray() As Byte = Nothing

                Dim DBS As clsDBStoreV2 = Nothing
                DBS = DeviceToDBStoreV2(dv)
                ' These early exits return 0, which converts to False for this Boolean function;
                ' in self-managed mode Finally still runs and disposes the transaction without a
                ' commit.
                If DBS Is Nothing Then Return 0
                ' A store with fewer than 7 named entries is not written at all.
                If (DBS.NamedCount < 7) Then Return 0

                ' The whole store is serialized into one byte array that becomes the object_data
                ' blob; if serialization fails, the insert is not run.
                If SerializeObject(DBS, Data_ByteArray) = False Then Return 0

                ' The blob is bound as binary through the @ByteArray parameter and kept out of the
                ' SQL text, while every other value is built into the statement string.
                Data_Parameter.DbType = DbType.Binary
                Data_Parameter.Value = Data_ByteArray


                Dim sqlstmt As New StringBuilder
                sqlstmt.Append("INSERT INTO [Devices] (")
                sqlstmt.Append("[ref],")
                sqlstmt.Append("[name],")
                sqlstmt.Append("[location],")
                sqlstmt.Append("[location2],")
                sqlstmt.Append("[Last_Change],")
                sqlstmt.Append("[devValue],")
                sqlstmt.Append("[devString],")
                sqlstmt.Append("[object_version],")
                sqlstmt.Append("[object_data]")
                sqlstmt.Append(") VALUES (")
                ' Numbers are rendered with ToString(P), and text fields go through DBTextQ, whose
                ' result is placed directly into the statement.
                sqlstmt.Append(dv.HSRef.ToString(P) & ",")
                sqlstmt.Append(DBTextQ(dv.HSName) & ",")
                sqlstmt.Append(DBTextQ(dv.HSLocation) & ",")
                sqlstmt.Append(DBTextQ(dv.HSLocation2) & ",")
                ' Last_Change is stored as text to the second, so fractional seconds are dropped.
                sqlstmt.Append("'" & Format(dv.HSLast_Change, "yyyy-MM-dd HH:mm:ss") & "',")
                sqlstmt.Append(dv.HSdevValue.ToString(P) & ",")
                sqlstmt.Append(DBTextQ(dv.HSdevString) & ",")
                ' Every row written here is tagged with object_version 101.
                sqlstmt.Append("101,")
                sqlstmt.Append("@ByteArray")
                sqlstmt.Append(");")
                SQLcommand.CommandText = sqlstmt.ToString
                SQLcommand.Parameters.Add(Data_Parameter)
                SQLcommand.ExecuteNonQuery()
                If Simplified Then
                    ' Commits only in self-managed mode; with a supplied command the row stays
                    ' pending until the caller commits.
                    Transaction.Commit()
                End If
                Return True
            Catch SQLex As System.Data.SQLite.SQLiteException
                ' refno was captured before the statement ran, so the log can still name the
                ' device.
                WriteMon("Error", "SQL Exception adding device record (Ref=" & refno.ToString & ") to the database: " & SQLex.Message & ", Code=" & SQLex.ErrorCode.ToString & ", Link=" & SQLex.HelpLink)
                Return False
            Catch ex As Exception
                WriteMon("Error", "Exception adding device record (Ref=" & refno.ToString & ") to the database: " & ex.Message)
                Return False
            Finally
                ' Cleanup covers only the objects this call created, so a caller's command and
                ' connection stay open for further rows.
                If Simplified Then
                    Transaction.Dispose()
                    SQLcommand.Dispose()
                    SQLconnection.Close()
                    SQLconnection.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Updates a device to the database.
        ''' </summary>
        ''' <param name="dv">The device.</param>
        ''' <param name="SQLcommand">An SQL Command object to be used (generally supplied by code updating a large number of devices at once). leave empty to use this function to open and close the connection it's self.</param>
        ''' <returns>True/False based on success. If SQLcommand is empty, commit is also executed on success.</returns>
        Private Function DeviceUpdate(ByRef dv As DeviceClass, ByRef SQLcommand As SQLiteCommand) As Boolean
            If dv Is Nothing Then Return False
            Dim Exist As Boolean = False
            Dim SQLconnection As SQLiteConnection = Nothing
            Dim Transaction As SQLiteTransaction = Nothing
            Dim Simplified As Boolean = False
            ' The statement builder sits outside the Try so the SQL exception handler can log the
            ' exact text that failed.
            Dim sqlstmt As New StringBuilder
            If SQLcommand Is Nothing Then
                Simplified = True
                ' With no command supplied, this call manages its own connection and transaction
                ' in the same way as DeviceAdd.
                SQLconnection = GetConnectionADODB(DBOpenMode.ReadWrite)
                If SQLconnection Is Nothing Then Return False
            End If
            Try
                If Simplified Then
                    SQLcommand = SQLconnection.CreateCommand
                    Transaction = SQLconnection.BeginTransaction
                End If

                Dim Data_Parameter As New System.Data.SQLite.SQLiteParameter("@ByteArray")
                Dim Data_ByteArray() As Byte = Nothing

                Dim DBS As clsDBStoreV2 = Nothing
                DBS = DeviceToDBStoreV2(dv)
                ' Same early exits as DeviceAdd: 0 becomes False, and a missing store, fewer than
                ' 7 named entries or a failed serialization leaves the row unchanged.
                If DBS Is Nothing Then Return 0
                If (DBS.NamedCount < 7) Then Return 0

                If SerializeObject(DBS, Data_ByteArray) = False Then Return 0


                Data_Parameter.DbType = DbType.Binary
                Data_Parameter.Value = Data_ByteArray

                sqlstmt.Append("UPDATE [Devices] SET ")
                ' The row is found by HSRef and its ref column is set to that same value, so an
                ' update never moves a device to a different ref.
                sqlstmt.Append("[ref]=" & dv.HSRef.ToString(P) & ",")
                sqlstmt.Append("[name]=" & DBTextQ(dv.HSName) & ",")
                sqlstmt.Append("[location]=" & DBTextQ(dv.HSLocation) & ",")
                sqlstmt.Append("[location2]=" & DBTextQ(dv.HSLocation2) & ",")
                ' Uses the same second-precision text format as DeviceAdd, so rows written by
                ' either method sort and compare alike.
                sqlstmt.Append("[Last_Change]=" & "'" & Format(dv.HSLast_Change, "yyyy-MM-dd HH:mm:ss") & "',")
                sqlstmt.Append("[devValue]=" & dv.HSdevValue.ToString(P) & ",")
                sqlstmt.Append("[devString]=" & DBTextQ(dv.HSdevString) & ",")
                sqlstmt.Append("[object_version]=" & "101,")
                sqlstmt.Append("[object_data]=@ByteArray")
                sqlstmt.Append(" WHERE [ref]=" & dv.HSRef.ToString(P))
                sqlstmt.Append(";")
                ' Clearing first lets one command be reused across many devices without @ByteArray
                ' parameters piling up from earlier calls.
                SQLcommand.Parameters.Clear()
                SQLcommand.CommandText = sqlstmt.ToString
                SQLcommand.Parameters.Add(Data_Parameter)
                ' The affected-row count is not checked, so a ref with no existing row still
                ' returns True and nothing is inserted.
                SQLcommand.ExecuteNonQuery()
                If Simplified Then
                    Transaction.Commit()
                End If
                Return True
            Catch SQLex As System.Data.SQLite.SQLiteException
                WriteMon("Error", "SQL Exception updating device record in the database: " & SQLex.Message & ", Code=" & SQLex.ErrorCode.ToString & ", Link=" & SQLex.HelpLink)
                ' Logs the statement text, where the blob appears only as @ByteArray because its
                ' bytes are bound separately.
                WriteMon("Error", "SQL Exception : " & sqlstmt.ToString)
                Return False
            Catch ex As Exception
                WriteMon("Error", "Exception updating device record in the database: " & ex.Message)
                Return False
            Finally
                If Simplified Then
                    Transaction.Dispose()
                    SQLcommand.Dispose()
                    SQLconnection.Close()
                    SQLconnection.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Removes the row for one ref on its own read-write connection, with no explicit
        ''' transaction and no way to pass in a command. It returns True whenever the statement
        ''' runs, even if no row had that ref.
        ''' </summary>
        Friend Function DeleteDevice(ByVal ref As Integer) As Boolean
            ' Debug logging runs only when bit 256 is set in gDebug; for example, 257 has that bit
            ' and logs, while 255 does not.
            If (gDebug And 256) = 256 Then WriteDebugLog("DeleteDevice(Ref=" & ref.ToString & ")", 256)

            Dim SQLconnection As SQLiteConnection = Nothing
            Dim SQLcommand As SQLiteCommand = Nothing

            SQLconnection = GetConnectionADODB(DBOpenMode.ReadWrite)
            If SQLconnection Is Nothing Then Return False

            Try
                SQLcommand = SQLconnection.CreateCommand
                ' The ref goes into the SQL text as a number, so no quoting is needed.
                SQLcommand.CommandText = "DELETE from Devices where ref = " & ref.ToString(P)
                SQLcommand.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                WriteMon("Error", "Delete (DeviceA) Error: " & ex.Message)
                Return False
            Finally
                ' Finally disposes the command and closes the connection on both the success and
                ' failure paths.
                SQLcommand.Dispose()
                SQLconnection.Close()
                SQLconnection.Dispose()
            End Try

        End Function

    End Class
End Namespace
