' Helpers for building SQL text, for reading typed values from a SQLite reader and for passing
' device setting changes on. Strings and dates are made into quoted SQL literals. Each ReadDB
' overload copies one column into a ByRef variable of its own type. When a column is DBNull the
' variable gets a default value, and any read error is logged instead of thrown.
' DeviceSettingChanged scans a comma-separated list of setting names and then raises a device
' config-change event. DoDBConfigItem hands work to the HSDB task queue when that object exists.
Imports Scheduler.Classes
Imports System.Globalization

Namespace SyvoNia.AlvoTra

Module Database_Utils

    Friend Const DFMT As String = "yyyy-MM-dd HH:mm:ss"
    ''' <summary>
    ''' Adds four digits of fractional seconds after a colon to the DFMT pattern.
    ''' </summary>
    Friend Const DFMTMS As String = "yyyy-MM-dd HH:mm:ss:ffff"
    ''' <summary>
    ''' The leading % lets the seven f's be read as a custom format, so it gives only the fraction
    ''' of a second to seven digits.
    ''' </summary>
    Friend Const FFMT As String = "%fffffff"
    Public P As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a SQL string literal, so it's becomes
    ''' it''s. Nothing and empty input both give an empty string.
    ''' </summary>
    Function DBText(ByRef sIn As String) As String
        If sIn Is Nothing Then Return ""
        If StringIsNullOrEmpty(sIn) Then Return ""
        Return Replace(sIn, "'", "''")
    End Function

    ''' <summary>
    ''' Same escaping as DBText, but the result is wrapped in single quotes. Nothing or empty input
    ''' gives the empty literal '' rather than an empty string.
    ''' </summary>
    Function DBTextQ(ByRef sIn As String) As String
        If sIn Is Nothing Then Return "''"
        If StringIsNullOrEmpty(sIn) Then Return "''"
        Return "'" & Replace(sIn, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Formats with DFMT in the invariant culture, so the separators do not depend on the machine's
    ''' locale. Fractional seconds are dropped.
    ''' </summary>
    Function DBDateQ(ByRef dteIn As Date) As String
        Return "'" & dteIn.ToString(DFMT, CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>
    ''' Returns True only for DBNull. Nothing returns False.
    ''' </summary>
    Function CheckNull(ByRef CheckItem As Object) As Boolean
        If TypeOf (CheckItem) Is DBNull Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Updates dbitem from clsitem. The branch is chosen by a case-insensitive search for STRING in
    ''' itype, so both "String" and "System.String" take the string path.
    ''' </summary>
    Sub DBItemCheck(ByRef dbitem As Object, ByRef clsitem As Object, ByVal itype As String)
        Dim x As String = ""

        If InStr(itype.ToUpper, "STRING") > 0 Then
            ' A DBNull field is compared as an empty string. So a DBNull or Nothing field whose
            ' class value is also empty stays as it is.
            x = IIf(TypeOf (dbitem) Is DBNull, "", dbitem)
            If x <> clsitem Then
                ' The empty Then branch stops dbitem from being set when it is Nothing and the
                ' class value is empty.
                If (dbitem Is Nothing) And (clsitem = "") Then
                Else
                    dbitem = clsitem
                End If
            End If
            Exit Sub
        Else
            ' For non-string types a DBNull field is always replaced by the class value.
            If TypeOf (dbitem) Is DBNull Then
                dbitem = clsitem
            Else
                If dbitem <> clsitem Then dbitem = clsitem    'if they are not the same then use the cls one
            End If

        End If


    End Sub

    ''' <summary>
    ''' Does nothing if the device, or the setting list, is Nothing, empty or only whitespace.
    ''' </summary>
    Friend Sub DeviceSettingChanged(ByRef dv As DeviceClass, ByVal What As String)

        If dv Is Nothing Then Exit Sub
        If What Is Nothing Then Exit Sub

        If String.IsNullOrEmpty(What) Then Exit Sub
        If String.IsNullOrEmpty(What.Trim) Then Exit Sub

        Try
            ' What is a comma-separated list of setting names, matched without regard to case.
            Dim x As String() = Split(What, ",")
            If x Is Nothing Then Exit Sub
            If x.Count < 1 Then Exit Sub

            Dim DBPriority As Boolean = False

            ' Scanning stops at the first name that sets DBPriority to True. Names whose Case has
            ' no assignment keep the earlier value. For "IOType,Misc", IOType sets False, then
            ' Misc sets True and the loop ends. For "Name,Location" it stays False.
            For Each item As String In x
                If StringIsNullOrEmpty(item) Then Continue For

                Select Case item.ToLower
                    Case "Support_UShort".ToLower
                        DBPriority = True
                    Case "Support_Byte".ToLower
                        DBPriority = True
                    Case "InterfaceInstance".ToLower
                    Case "Buttons".ToLower
                    Case "Can_Dim".ToLower
                        DBPriority = True
                    Case "Dev_Type_String".ToLower
                        DBPriority = False
                    Case "DeviceType".ToLower
                        DBPriority = True
                    Case "Interface".ToLower
                        DBPriority = True
                    Case "IOMisc".ToLower
                        DBPriority = False
                    Case "IOType".ToLower
                        DBPriority = False
                    Case "Location".ToLower
                    Case "Location2".ToLower
                    Case "Misc".ToLower
                        DBPriority = True
                    Case "Name".ToLower
                    Case "Ref".ToLower
                    Case "Relationship".ToLower
                        DBPriority = True
                    Case "Status_Support".ToLower
                        DBPriority = True
                    Case "Technology".ToLower
                        DBPriority = True
                    Case "VSPairs".ToLower
                        DBPriority = True
                    Case "VGPairs".ToLower
                        DBPriority = True
                End Select

                If DBPriority = True Then Exit For

            Next

            If DBPriority = True Then
                Try

                Catch ex As Exception

                End Try

            End If

            ' Runs whatever the names were, and passes the device's HSRef and the whole What
            ' string unchanged. Any exception in this block is only logged through the debug
            ' status call.
            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.ConfigChange, What)
        Catch ex As Exception
            fDEBUG_STATUS_CHANGE("DeviceSettingChanged threw an exception: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Only DoWhat is queued. When HSDB is Nothing, nothing is queued, yet the result is True in
    ''' every case.
    ''' </summary>
    Friend Function DoDBConfigItem(DoWhat As DBDoWhat, Optional ByVal SaveThis As Object = Nothing, Optional ref As Integer = 0) As Boolean
        If HSDB IsNot Nothing Then
            HSDB.QueueTask(DoWhat)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Every overload follows this pattern. With a null reader, Obj is left untouched. A DBNull
    ''' column gives a default value. On an exception, such as a type mismatch, Obj keeps its
    ''' earlier value and an error naming the column and destination type is written to the monitor.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As String, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                ' Strings get "" rather than Nothing for DBNull, so callers can use the result
                ' without checking for null.
                Obj = ""
            Else
                Obj = SQLreader.GetString(i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Friend Sub ReadDB(ByRef Obj As Integer, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                ' For numeric overloads, assigning Nothing gives zero.
                Obj = Nothing
            Else
                Obj = SQLreader.GetInt32(i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Friend Sub ReadDB(ByRef Obj As Date, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                ' Nothing for a Date is Date.MinValue, not a null value.
                Obj = Nothing
            Else
                Obj = SQLreader.GetDateTime(i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Friend Sub ReadDB(ByRef Obj As Int16, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Nothing
            Else
                Obj = SQLreader.GetInt16(i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Friend Sub ReadDB(ByRef Obj As Boolean, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                ' Booleans default to False for DBNull.
                Obj = False
            Else
                Obj = SQLreader.GetBoolean(i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Friend Sub ReadDB(ByRef Obj As Double, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Nothing
            Else
                Obj = SQLreader.GetDouble(i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Friend Sub ReadDB(ByRef Obj As Single, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Nothing
            Else
                Obj = SQLreader.GetFloat(i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Friend Sub ReadDB(ByRef Obj As Byte, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Nothing
            Else
                Obj = SQLreader.GetByte(i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Friend Sub ReadDB(ByRef Obj As Decimal, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Nothing
            Else
                Obj = SQLreader.GetDecimal(i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Friend Sub ReadDB(ByRef Obj As Long, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Nothing
            Else
                Obj = SQLreader.GetInt64(i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Friend Sub ReadDB(ByRef Obj As Byte(), ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, i As Integer)
        If SQLreader Is Nothing Then Exit Sub

        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Nothing
            Else
                ' The blob is read in chunks by GetBytesUtil, since GetBytes fills a buffer of
                ' fixed size. DBNull gives a Nothing array.
                Obj = GetBytesUtil(SQLreader, i)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & TypeName(Obj) & " Ex=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole blob in column i by calling GetBytes in 2048-byte chunks, moving forward
    ''' until a call returns 0. A 5000-byte blob is read as 2048, 2048 and 904 bytes, and the fourth
    ''' call returns 0. The caller must have checked IsDBNull first.
    ''' </summary>
    Friend Function GetBytesUtil(reader As System.Data.SQLite.SQLiteDataReader, i As Integer) As Byte()
        Const CHUNK_SIZE As Integer = 2 * 1024
        Dim chunkBuffer As Byte() = New Byte(CHUNK_SIZE - 1) {}
        Dim bytesRead As Long
        Dim fieldOffset As Long = 0
        Using stream As New IO.MemoryStream()
            bytesRead = reader.GetBytes(i, fieldOffset, chunkBuffer, 0, chunkBuffer.Length)
            Do While bytesRead > 0
                ' Copies only the bytesRead bytes, so a short last chunk does not add stale bytes
                ' left in chunkBuffer from the previous read.
                Dim actual(bytesRead - 1) As Byte
                Buffer.BlockCopy(chunkBuffer, 0, actual, 0, Convert.ToInt32(bytesRead))
                stream.Write(actual, 0, actual.Length)
                ' The offset must move by the count actually read, or the next call would read the
                ' same bytes again.
                fieldOffset += bytesRead
                bytesRead = reader.GetBytes(i, fieldOffset, chunkBuffer, 0, chunkBuffer.Length)
            Loop
            Return stream.ToArray()
        End Using
    End Function

End Module
End Namespace
