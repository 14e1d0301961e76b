' Runs zip and unzip jobs on a background thread, built on SharpZipLib streams. The caller sets
' the properties, then calls Start_UnZipFile or Start_ZipFile; each starts a new thread running
' UnZipFile or ZipFile and keeps it in ThreadObject. The worker copies the settings into locals,
' does the work and sets Finished when it stops, whether it succeeded or failed. Errors are
' reported through Global_Utils.WriteMon and stored in ZipError rather than thrown, so callers
' poll Finished and then read ZipError.
Imports System.IO

Namespace SyvoNia

<Serializable()> _
Public Class clsZipAction
    Private Enum ZipAction
        Zip
        Unzip
    End Enum

    ''' <summary>
    ''' Holds the Thread created by the last Start_ call, exposed through ThreadObject.
    ''' </summary>
    Private m_ThreadObject As Object
    Private m_sToZip As String

    Private m_bFlatten As Boolean
    ''' <summary>
    ''' RemoveBase is on by default, so zipped entry names are relative to the folder being zipped
    ''' unless the caller turns it off.
    ''' </summary>
    Private m_bRemoveBase As Boolean = True
    ''' <summary>
    ''' Only ZipFile reads this field; UnZipFile reads m_sPassword instead.
    ''' </summary>
    Private m_sPass As String

    ''' <summary>
    ''' Passed unchanged to ZipOutputStream.SetLevel; 6 is the default compression level.
    ''' </summary>
    Private m_shrtLevel As Int16 = 6
    Private m_sZipFileName As String
    Private m_sPassword As String
    Private m_bOverWrite As Boolean = False
    Private m_bIgnoreZipDirs As Boolean = False
    Private m_sFilename As String = ""
    Private m_sDestination As String
    Private m_bFinished As Boolean = False
    ''' <summary>
    ''' Stays -1 until the worker thread has started and recorded its managed thread id, so reading
    ''' ThreadID right after a Start_ call can still return -1.
    ''' </summary>
    Private m_iThread As Integer = -1

    Private mvarZipAction As ZipAction

    Public Property Filename() As String
        Get
            Filename = m_sFilename
        End Get
        Set(ByVal Value As String)
            m_sFilename = Value
        End Set
    End Property

    Public Property Destination() As String
        Get
            Destination = m_sDestination
        End Get
        Set(ByVal Value As String)
            m_sDestination = Value
        End Set
    End Property

    Public Property IgnoreZipDirs() As Boolean
        Get
            IgnoreZipDirs = m_bIgnoreZipDirs
        End Get
        Set(ByVal Value As Boolean)
            m_bIgnoreZipDirs = Value
        End Set
    End Property

    Public Property OverWrite() As Boolean
        Get
            OverWrite = m_bOverWrite
        End Get
        Set(ByVal Value As Boolean)
            m_bOverWrite = Value
        End Set
    End Property


    Public Property Password() As String
        Get
            Password = m_sPassword
        End Get
        Set(ByVal Value As String)
            m_sPassword = Value
        End Set
    End Property

    Public Property ZipFileName() As String
        Get
            ZipFileName = m_sZipFileName
        End Get
        Set(ByVal Value As String)
            m_sZipFileName = Value
        End Set
    End Property

    Public Property Level() As Int16
        Get
            Level = m_shrtLevel
        End Get
        Set(ByVal Value As Int16)
            m_shrtLevel = Value
        End Set
    End Property

    Public Property Pass() As String
        Get
            Pass = m_sPass
        End Get
        Set(ByVal Value As String)
            m_sPass = Value
        End Set
    End Property

    Public Property RemoveBase() As Boolean
        Get
            RemoveBase = m_bRemoveBase
        End Get
        Set(ByVal Value As Boolean)
            m_bRemoveBase = Value
        End Set
    End Property

    Public Property Flatten() As Boolean
        Get
            Flatten = m_bFlatten
        End Get
        Set(ByVal Value As Boolean)
            m_bFlatten = Value
        End Set
    End Property

    Public Property [ToZip]() As String
        Get
            [ToZip] = m_sToZip
        End Get
        Set(ByVal Value As String)
            m_sToZip = Value
        End Set
    End Property

    Public ReadOnly Property ThreadID() As Integer
        Get
            ThreadID = m_iThread
        End Get
    End Property

    Public ReadOnly Property Finished() As Boolean
        Get
            Finished = m_bFinished
        End Get
    End Property


    Public ReadOnly Property ThreadObject() As Object
        Get
            ThreadObject = m_ThreadObject
        End Get
    End Property

    ''' <summary>
    ''' Most failures overwrite this message, but per-file failures in ZipFile are appended, so one
    ''' run can leave several messages joined together.
    ''' </summary>
    Private mvarZipError As String = ""
    Public ReadOnly Property ZipError() As String
        Get
            Return mvarZipError
        End Get

    End Property

    ''' <summary>
    ''' Finished is reset before the thread starts, so a caller polling it cannot see the true value
    ''' from an earlier run.
    ''' </summary>
    Public Sub Start_UnZipFile()

        mvarZipAction = ZipAction.Unzip
        m_bFinished = False
        Dim t As New Threading.Thread(AddressOf UnZipFile)
        t.Name = "UnZipFile_" & Global_Utils.ThreadDate & "_"
        m_ThreadObject = t
        t.Start()

    End Sub

    ''' <summary>
    ''' Worker for Start_UnZipFile. It resolves the output folder, then reads entries one at a time
    ''' and writes each one to disk under that folder. Entries that would land outside the folder
    ''' are skipped.
    ''' </summary>
    Private Sub UnZipFile()

        m_iThread = System.Threading.Thread.CurrentThread.ManagedThreadId
        Dim FDir As String = ""
        Dim DDir As String = ""
        Dim FN As String = ""
        Dim z As ICSharpCode.SharpZipLib.Zip.ZipInputStream = Nothing
        Dim zent As ICSharpCode.SharpZipLib.Zip.ZipEntry = Nothing
        Dim bw As System.IO.BinaryWriter = Nothing
        Const bufferSize As Integer = 256000
        ' A VB array bound is the upper index, so this buffer holds bufferSize + 1 bytes.
        Dim buffer(bufferSize) As Byte
        Dim bytesRead As Int32
        Dim totalRead As Long
        Dim sFN As String = ""
        Dim sDDir As String = ""
        Dim bIgnoreZipDirs As Boolean
        Dim bOver As Boolean
        Dim sPass As String = ""

        'dimension all variables locally to avoid threading collisions with 
        'other threads running the same function!

        sFN = Scheduler.Global_Utils.FixPath(m_sFilename)
        ' The fields are copied on the worker thread, so property changes made after
        ' Start_UnZipFile returns may or may not be seen, depending on timing.
        sDDir = m_sDestination
        bIgnoreZipDirs = m_bIgnoreZipDirs
        bOver = m_bOverWrite
        sPass = m_sPassword

        If System.IO.File.Exists(sFN) = False Then
            Global_Utils.WriteMon("Error", "Bad filename of " & sFN & " passed to UnZip function.")
            mvarZipError = "Bad filename of " & sFN & " passed to UnZip function."
            m_bFinished = True
            Exit Sub
        End If

        Dim stream As System.IO.FileStream

        'Get file information
        Try
            FDir = System.IO.Path.GetDirectoryName(sFN)

            'Use the current directory of the file if none was specified
            If sDDir Is Nothing OrElse sDDir.Trim = "" Then
                DDir = FDir
            Else
                'If Destination starts with a dot, treat it as a subdirectory
                If Left(sDDir.Trim, 1) = "." Then
                    ' Adding a trailing backslash makes GetDirectoryName drop only that separator
                    ' instead of the last folder name; without it, "C:\data\out" would turn into
                    ' "C:\data".
                    If Right(sDDir.Trim, 1) = "\" Then
                        DDir = System.IO.Path.GetDirectoryName(FDir & "\" & sDDir.Trim)
                    Else
                        DDir = System.IO.Path.GetDirectoryName(FDir & "\" & sDDir.Trim & "\")
                    End If

                ElseIf InStr(sDDir, ":\") = 0 And Not sDDir.StartsWith("/") And Not sDDir.StartsWith("\\") Then
                    'Otherwise, if it isn't an absolute path then assume it is a subdirectory
                    If Right(sDDir.Trim, 1) = "\" Then
                        DDir = System.IO.Path.GetDirectoryName(FDir & "\" & sDDir.Trim)
                    Else
                        DDir = System.IO.Path.GetDirectoryName(FDir & "\" & sDDir.Trim & "\")
                    End If
                Else
                    If Right(sDDir.Trim, 1) = "\" Then
                        DDir = System.IO.Path.GetDirectoryName(sDDir.Trim)
                    Else
                        DDir = System.IO.Path.GetDirectoryName(sDDir.Trim & "\")
                    End If
                End If
            End If
        Catch ex1 As Exception
            Global_Utils.WriteMon("Error", "Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex1.Message)
            mvarZipError = "Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex1.Message
            m_bFinished = True
            Exit Sub
        End Try

        'Create Destination directory 
        Try
            ' Creates the whole folder chain if it is missing; a failure ends the run with
            ' Finished set.
            If System.IO.Directory.Exists(Scheduler.Global_Utils.FixPath(DDir)) = False Then System.IO.Directory.CreateDirectory(Scheduler.Global_Utils.FixPath(DDir))
        Catch ex2 As Exception
            Global_Utils.WriteMon("Error", "Error creating output directory (" & DDir & ") for UnZip function: " & ex2.Message)
            mvarZipError = "Error creating output directory (" & DDir & ") for UnZip function: " & ex2.Message
            m_bFinished = True
            Exit Sub
        End Try

        ' Entry paths are built by plain concatenation (DDir & FDir & "\" & FN), so DDir must end
        ' in a separator.
        If Right(DDir, 1) <> "\" Then DDir = DDir & "\"

        stream = Nothing

        'Create input stream for file
        Try
            stream = System.IO.File.OpenRead(Scheduler.Global_Utils.FixPath(sFN))
        Catch ex3 As Exception
            Global_Utils.WriteMon("Error", "Error setting up input stream for " & sFN & ", " & ex3.Message)
            mvarZipError = "Error setting up input stream for " & sFN & ", " & ex3.Message
            m_bFinished = True
            Exit Sub
        End Try

        ' If this step fails the method returns without setting Finished.
        Try
            z = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(stream)
        Catch ex4 As Exception
            Global_Utils.WriteMon("Error", "Error setting up input stream for " & sFN & ", " & ex4.Message)
            mvarZipError = "Error setting up input stream for " & sFN & ", " & ex4.Message
            Exit Sub
        End Try

        'set password if one was specified
        Try
            ' The password is set only when one was given, so archives without encryption open
            ' with the default stream settings.
            If Not String.IsNullOrEmpty(sPass) Then
                z.Password = sPass
            End If
        Catch ex5 As Exception
            Global_Utils.WriteMon("Error", "Error setting password for zip, " & ex5.Message)
            mvarZipError = "Error setting password for zip, " & ex5.Message
        End Try


        Try
            While True
                Try
                    ' A failure while reading the next header is logged and then treated as the
                    ' end of the archive, because zent is set to Nothing and the loop exits below.
                    zent = z.GetNextEntry
                Catch ex6 As Exception
                    Global_Utils.WriteMon("Error", "Error in UnZipFile: " & ex6.Message)
                    mvarZipError = "Error in UnZipFile: " & ex6.Message
                    zent = Nothing
                End Try

                If zent Is Nothing Then Exit While

                ' With IgnoreZipDirs, every entry is written straight into DDir and its folder
                ' part is dropped, so entries with the same file name in different folders land on
                ' the same path.
                If bIgnoreZipDirs = True Then
                    FDir = ""
                Else
                    FDir = System.IO.Path.GetDirectoryName(zent.Name)
                End If

                FN = System.IO.Path.GetFileName(zent.Name)

                ' This check runs before any folder or file is created. For example, with DDir
                ' "C:\out\", an entry named "..\x.txt" resolves to "C:\x.txt", which fails the
                ' check and is skipped without stopping the remaining entries.
                If Not IsInsideFolder(DDir, DDir & FDir & "\" & FN) Then
                    Global_Utils.WriteMon("Error", "Zip entry '" & zent.Name & "' resolves outside of the output directory (" & DDir & "), entry skipped.")
                    mvarZipError = "Zip entry '" & zent.Name & "' resolves outside of the output directory (" & DDir & "), entry skipped."
                    Continue While
                End If

                ' Creates the entry's own subfolder; unlike other per-entry problems, a failure
                ' here stops the whole run.
                If Not System.IO.Directory.Exists(Scheduler.Global_Utils.FixPath(DDir & FDir)) Then
                    Try
                        System.IO.Directory.CreateDirectory(Scheduler.Global_Utils.FixPath(DDir & FDir))
                    Catch ex7 As Exception
                        Global_Utils.WriteMon("Error", "Error creating zip file output directory (" & DDir & FDir & "), " & ex7.Message)
                        mvarZipError = "Error creating zip file output directory (" & DDir & FDir & "), " & ex7.Message
                        z.Close()
                        m_bFinished = True
                        Exit Sub
                    End Try
                End If


                Global_Utils.Application.DoEvents()

                ' Directory entries, entries with no file name part and any "thumbs.db" (any
                ' letter case) create no file; their folder was already created above.
                If FN = "" Or zent.IsDirectory = True OrElse FN.ToLower = "thumbs.db" Then
                    'just a directory, start next record
                    Continue While
                End If

                Try
                    Dim bMakeNewFile As Boolean
                    ' When the file already exists and OverWrite is off, the entry is skipped
                    ' entirely, including the timestamp update below.
                    If System.IO.File.Exists(DDir & FDir & "\" & FN) Then
                        If bOver = True Then
                            bMakeNewFile = True
                        Else
                            Continue While
                        End If
                    Else
                        bMakeNewFile = True
                    End If
                    If bMakeNewFile = True Then bw = New System.IO.BinaryWriter(System.IO.File.Create(DDir & FDir & "\" & FN))

                Catch ex8 As Exception
                    Global_Utils.WriteMon("Error", "Error creating zip output file (" & DDir & FDir & "\" & FN & "), " & ex8.Message)
                    mvarZipError = "Error creating zip output file (" & DDir & FDir & "\" & FN & "), " & ex8.Message
                    z.Close()
                    m_bFinished = True
                    Exit Sub
                End Try


                'Unzip the underlying file
                bytesRead = 2048
                totalRead = 0

                Try

                    ' The loop ends when Read returns 0 or, if the entry's Size is known (zero or
                    ' more), once that many bytes have been copied. A negative Size means the size
                    ' is not known, so only the zero-byte read ends the loop.
                    Do
                        Try
                            bytesRead = z.Read(buffer, 0, buffer.Length)

                        Catch ex9 As Exception
                            Global_Utils.WriteMon("Error", "Zip Read exception: " & ex9.Message)
                            mvarZipError = "Zip Read exception: " & ex9.Message
                            ' The writer is closed before returning so the partly written file is
                            ' not left open.
                            CloseQuietly(bw)
                            z.Close()
                            m_bFinished = True
                            Exit Sub
                        End Try

                        totalRead += bytesRead

                        If bytesRead > 0 Then
                            bw.Write(buffer, 0, bytesRead)
                        Else
                            Exit Do
                        End If
                        If zent.Size >= 0 AndAlso totalRead >= zent.Size Then Exit Do
                    Loop
                    bw.Close()

                Catch ex10 As Exception
                    Global_Utils.WriteMon("Error", "Error processing file " & zent.Name & ", size is " & bytesRead.ToString & ", and error is " & ex10.Message)
                    mvarZipError = "Error processing file " & zent.Name & ", size is " & bytesRead.ToString & ", and error is " & ex10.Message
                    CloseQuietly(bw)
                End Try

                ' Both the modified and created times are taken from the entry's stored date, so
                ' the extracted file keeps the time recorded in the archive rather than the time
                ' it was extracted.
                Try
                    'set last write time
                    Dim FI As New FileInfo(DDir & FDir & "\" & FN)
                    FI.LastWriteTime = zent.DateTime
                    FI.CreationTime = zent.DateTime
                Catch ex12 As Exception
                    Global_Utils.WriteMon("Error", "Error setting creation date for file '" & zent.Name & "', error is " & ex12.Message)
                    mvarZipError = "Error setting creation date for file '" & zent.Name & "', error is " & ex12.Message
                End Try

            End While
        Catch ex11 As Exception
            ' Erl is the VB line-number function and is added to the message alongside the
            ' exception text.
            Global_Utils.WriteMon("Error", "Error unzipping " & sFN & ", " & ex11.Message & " on line " & Erl.ToString)
            mvarZipError = "Error unzipping " & sFN & ", " & ex11.Message & " on line " & Erl.ToString
        End Try

        m_bFinished = True
        z.Close()

    End Sub


    ''' <summary>
    ''' Returns True when sPath, after GetFullPath resolves any ".." segments, lies under sBase. A
    ''' separator is appended to the base so "C:\out" does not also match "C:\outside\a.txt". The
    ''' comparison ignores letter case, and any path GetFullPath rejects counts as outside.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal sBase As String, ByVal sPath As String) As Boolean
        Try
            Dim sFullBase As String = System.IO.Path.GetFullPath(sBase)
            If Not sFullBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then sFullBase &= System.IO.Path.DirectorySeparatorChar
            Dim sFull As String = System.IO.Path.GetFullPath(sPath)
            Return sFull.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Used on error paths to release a writer or stream without throwing again, so the error
    ''' already recorded stays the one reported. A Nothing argument is ignored.
    ''' </summary>
    Private Shared Sub CloseQuietly(ByVal o As System.IDisposable)
        Try
            If o IsNot Nothing Then o.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors Start_UnZipFile: it resets Finished, starts ZipFile on a new thread and stores that
    ''' thread in ThreadObject.
    ''' </summary>
    Public Sub Start_ZipFile()
        'gets all subfolder names and zips to a zip file

        mvarZipAction = ZipAction.Zip
        m_bFinished = False
        Dim t As New Threading.Thread(AddressOf ZipFile)
        t.Name = "ZipFile_" & Global_Utils.ThreadDate & "_"
        m_ThreadObject = t
        t.Start()


    End Sub

    ''' <summary>
    ''' Worker for Start_ZipFile. It builds a list of input files, then writes each file to the
    ''' archive as one entry, naming the entry according to RemoveBase and Flatten.
    ''' </summary>
    Private Sub ZipFile()

        'dimension all variables locally to avoid threading collisions with 
        'other threads running the same function!
        m_iThread = System.Threading.Thread.CurrentThread.ManagedThreadId
        Dim sZipExts As String = ""
        Dim arFiles(-1) As String
        Dim sFN As String = ""
        Dim sRootPath As String = ""
        Dim sFDir As String = ""
        Dim Z As ICSharpCode.SharpZipLib.Zip.ZipOutputStream = Nothing
        Dim sToZip As String = ""
        Dim sZipFileName As String = ""
        Dim shrtLevel As Int16
        Dim sPass As String = ""

        sToZip = m_sToZip
        sZipFileName = m_sZipFileName
        shrtLevel = m_shrtLevel
        sPass = m_sPass

        Dim bRemoveBase As Boolean = m_bRemoveBase
        Dim bFlatten As Boolean = m_bFlatten

        Try
            ' Any extension other than .zip (letter case ignored) gets one added: "backup" becomes
            ' "backup.zip" and "backup." becomes "backup.zip", while "a.ZIP" stays as it is.
            sZipExts = System.IO.Path.GetExtension(sZipFileName)
            If sZipExts.Trim.ToUpper <> ".ZIP" Then
                If Right(sZipFileName.Trim, 1) = "." Then
                    sZipFileName = sZipFileName & "zip"
                Else
                    sZipFileName = sZipFileName & ".zip"
                End If
            End If

            ' A path that names neither a file nor a folder ends the run, and no archive is
            ' created.
            If System.IO.File.Exists(Scheduler.Global_Utils.FixPath(sToZip)) Or System.IO.Directory.Exists(Scheduler.Global_Utils.FixPath(sToZip)) Then
                'file or directory probably exists
                If System.IO.Directory.Exists(Scheduler.Global_Utils.FixPath(sToZip)) And Not System.IO.File.Exists(Scheduler.Global_Utils.FixPath(sToZip)) Then
                    'must be a directory
                    sRootPath = sToZip
                    ' arFiles is passed to Zip.RecurseDirectories; the loop below reads whatever
                    ' arFiles holds afterwards. sRootPath is used later to strip the base folder
                    ' from entry names.
                    Zip.RecurseDirectories(sToZip, arFiles)
                ElseIf System.IO.File.Exists(sToZip) Then
                    'Zip only that file
                    sRootPath = ""
                    ' Grows the empty array (upper bound -1) to hold one element, the single file
                    ' being zipped.
                    ReDim Preserve arFiles(UBound(arFiles) + 1)
                    arFiles(UBound(arFiles)) = sToZip
                End If

            Else
                Global_Utils.WriteMon("Error", "Invalid zip file referenced passed to ZipFile: " & sToZip)
                mvarZipError = "Invalid zip file referenced passed to ZipFile: " & sToZip
                m_bFinished = True
                Exit Sub
            End If

            If System.IO.File.Exists(sZipFileName) Then
                ' An existing archive is truncated and rewritten, never appended to.
                Z = New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(System.IO.File.Open(sZipFileName, FileMode.Truncate, FileAccess.Write))
            Else
                Z = New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(System.IO.File.Create(sZipFileName))
            End If
            Z.SetLevel(shrtLevel)

            If Not String.IsNullOrEmpty(sPass) Then
                Z.Password = sPass
            End If

            ' The drive or share root is removed here and from each file name below, so the two
            ' stay comparable. For example, sToZip "C:\data\logs" becomes "data\logs".
            If IO.Path.IsPathRooted(sRootPath) Then
                sRootPath = sRootPath.Substring(IO.Path.GetPathRoot(sRootPath).Length)
            End If

            'create a file entry for the zip entry
            Dim ZEnt As ICSharpCode.SharpZipLib.Zip.ZipEntry = Nothing
            Dim buffer As Byte()
            Dim fs As FileStream = Nothing
            For Each sFN In arFiles
                Try
                    ' Files that have disappeared since the list was built are skipped silently.
                    If Global_Utils.FileExists(Scheduler.Global_Utils.FixPath(sFN)) = False Then Continue For

                    Try
                        fs = System.IO.File.OpenRead(Scheduler.Global_Utils.FixPath(sFN))
                    Catch ex As Exception
                        Global_Utils.WriteMon("Warning", "In ZipFile, exception opening " & sFN & " : " & ex.Message)
                        Continue For
                    End Try

                    ' The whole file is read into one buffer sized to its length; a zero-length
                    ' file gives ReDim buffer(-1), an empty array.
                    ReDim buffer(CInt(fs.Length - 1))
                    fs.Read(buffer, 0, buffer.Length)

                    If IO.Path.IsPathRooted(sFN) Then
                        sFN = sFN.Substring(IO.Path.GetPathRoot(sFN).Length)
                    End If

                    Global_Utils.Application.DoEvents()

                    ' Worked example: sRootPath "data\logs" and file "C:\data\logs\a\b.txt". The
                    ' root is stripped to give "data\logs\a\b.txt", the first match of the base is
                    ' removed to give "\a\b.txt", and the leading separator is dropped to leave
                    ' "a\b.txt". Only the first occurrence is replaced (count 1).
                    If bRemoveBase = True Then
                        If InStr(sFN, sRootPath) > 0 Then
                            sFN = Replace(sFN, sRootPath, "", 1, 1)
                            If Left(sFN, 1) = IO.Path.DirectorySeparatorChar Then
                                sFN = sFN.Substring(1)
                            End If
                        End If
                    End If
                    ' Flatten keeps only "b.txt" from the example above, so files with the same
                    ' name in different subfolders become duplicate entry names.
                    If bFlatten = True Then
                        ZEnt = New ICSharpCode.SharpZipLib.Zip.ZipEntry(IO.Path.GetFileName(sFN)) 'zip only the filename, as in "flatten" used in contextmenu
                    Else
                        ZEnt = New ICSharpCode.SharpZipLib.Zip.ZipEntry(sFN)
                    End If

                    ' Entries are stamped with the time of zipping, not the source file's modified
                    ' time.
                    ZEnt.DateTime = Date.Now
                    ' The size is set before PutNextEntry, and the source stream is closed once
                    ' its bytes are in memory.
                    ZEnt.Size = fs.Length
                    fs.Close()

                    ' Zip64 is switched off for every entry, so entries are written in the classic
                    ' zip format.
                    Z.UseZip64 = ICSharpCode.SharpZipLib.Zip.UseZip64.Off
                    Z.PutNextEntry(ZEnt)
                    Z.Write(buffer, 0, buffer.Length)
                    Z.CloseEntry()

                Catch ex As Exception
                    Global_Utils.WriteMon("Error", "In ZipFile, exception zipping files: " & ex.Message)
                    ' Per-file errors are appended rather than overwritten, and the loop goes on
                    ' to the next file.
                    mvarZipError &= " Error in ZipFile, exception zipping files: " & ex.Message
                    CloseQuietly(fs)
                End Try
            Next
            ' With IsStreamOwner set, closing the zip stream also closes the FileStream it wraps,
            ' which releases the archive file.
            Z.IsStreamOwner = True
            Z.Close()

            m_bFinished = True

        Catch ex As Exception
            Global_Utils.WriteMon("Error", "In Zip file handling: " & ex.Message)
            mvarZipError = "In Zip file handling: " & ex.Message
            ' On an outer failure the partly written archive stream is disposed, and Finished is
            ' still set so pollers do not wait forever.
            CloseQuietly(Z)
            m_bFinished = True
        End Try
        m_bFinished = True

    End Sub

End Class

End Namespace
