' Collects file paths recursively and extracts zip archives through SharpZipLib.
' RecurseDirectories appends every file under a folder tree to a caller-supplied array.
' Updater_UnZipFile first resolves a destination folder, either relative to the archive's own
' folder or as an absolute path, and creates it. It then streams each entry to disk, calling
' IsInsideFolder first so that entries resolving outside that folder are skipped. Failures are
' reported through Global_Utils.WriteMon instead of being thrown: some end the whole extraction,
' while others only skip the current step or entry.
Option Strict Off
Option Explicit On

Imports System.IO
Imports ICSharpCode.SharpZipLib

Namespace SyvoNia
    Friend Module Zip
        ''' <summary>
        ''' FileList must already be an array, because its upper bound is read before each append. A
        ''' zero-length array starts filling at index 0, while an array declared with one slot keeps
        ''' that slot and gets the first path at index 1.
        ''' </summary>
        Public Sub RecurseDirectories(SourceDir As String, ByRef FileList() As String)
            Dim d As DirectoryInfo = New DirectoryInfo(Scheduler.Global_Utils.FixPath(SourceDir))
            Dim recurseDir As DirectoryInfo
            Dim FName As String = ""
            Dim Files() As String

            Try
                Files = IO.Directory.GetFiles(Scheduler.Global_Utils.FixPath(SourceDir))
                For Each FName In Files
                    ' The array grows by exactly one slot, so UBound on the next line points at
                    ' the new empty slot.
                    ReDim Preserve FileList(UBound(FileList) + 1)
                    FileList(UBound(FileList)) = FName
                Next

                ' Files in the current folder are added before any subfolder is visited, so a
                ' parent's files always come before the files of its children.
                For Each recurseDir In d.GetDirectories("*")
                    RecurseDirectories(recurseDir.FullName, FileList)
                Next recurseDir


            Catch ex As Exception
                ' Each recursive call has its own handler. A failure in one folder drops that
                ' folder's remaining files and subfolders, but the caller still goes on to the
                ' next sibling, and paths already appended stay in the list.
                Global_Utils.WriteMon("Error", "Error in RecurseDirectories, " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' For use with HS Updater only
        ''' </summary>
        Public Sub Updater_UnZipFile(filename As String, Optional destination As String = "", Optional IgnoreZipDirs As Boolean = False, Optional OverWrite As Boolean = False, Optional password As String = "")
            Dim FDir As String = ""
            Dim DDir As String = ""
            Dim FName As String = ""

            Dim Instream As ICSharpCode.SharpZipLib.Zip.ZipInputStream = Nothing
            Dim ZipEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry = Nothing
            Dim Outstream As System.IO.BinaryWriter = Nothing
            Dim size As Integer = 2048
            ' The array is declared with upper bound 2048, so it holds 2049 bytes, and each Read
            ' asks for data.Length bytes.
            Dim data(size) As Byte
            Dim totalBytes As Long

            Dim Line As String
            Line = "\"
            ' Line ends up as "/". It is the separator used by the dot-relative and absolute
            ' branches and by the trailing-separator check, while the other relative branch joins
            ' with "\" literally.
            Line = "/"

            filename = Scheduler.Global_Utils.FixPath(filename)

            If Not System.IO.File.Exists(filename) Then
                Global_Utils.WriteMon("Error", "Bad filename of " & filename & " passed to UnZip function.")
                Exit Sub
            End If

            Try
                FDir = Path.GetDirectoryName(filename)

                ' A blank or whitespace-only destination extracts next to the archive itself.
                If destination.Trim = "" Then
                    DDir = FDir
                Else
                    If Left(destination.Trim, 1) = "." Then
                        If Right(destination.Trim, 1) = Line Then
                            ' The path ends with a separator, so GetDirectoryName returns the
                            ' named folder itself rather than its parent. For example, "out"
                            ' becomes ".../out/", which yields ".../out".
                            DDir = Path.GetDirectoryName(Scheduler.Global_Utils.FixPath(FDir & Line & destination.Trim))
                        Else
                            ' Without an existing trailing separator, one is appended so that
                            ' GetDirectoryName keeps the last folder name instead of stripping it
                            ' as if it were a file.
                            DDir = Path.GetDirectoryName(Scheduler.Global_Utils.FixPath(FDir & Line & (destination.Trim & Line)))
                        End If
                    Else
                        ' Only a drive form like "C:\", a leading "/" or a network share "\\" counts as
                        ' absolute. Anything else is taken relative to the archive's folder.
                        If InStr(destination, ":\") = 0 And Not destination.StartsWith("/") And Not destination.StartsWith("\\") Then ' relative path
                            If Right(destination.Trim, 1) = "\" Then
                                DDir = Path.GetDirectoryName(Scheduler.Global_Utils.FixPath(FDir & "\" & destination.Trim))
                            Else
                                DDir = Path.GetDirectoryName(Scheduler.Global_Utils.FixPath(FDir & "\" & destination.Trim & "\"))
                            End If
                        Else                                                        ' assume absolute path start
                            If Right(destination.Trim, 1) = Line Then
                                DDir = Path.GetDirectoryName(destination.Trim)
                            Else
                                DDir = Path.GetDirectoryName(destination.Trim & Line)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' If resolution fails, DDir may still be empty, and execution goes on to the
                ' creation step with that value.
                Global_Utils.WriteMon("Error", "Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex.Message)
            End Try

            Try
                ' CreateDirectory also creates any missing intermediate folders.
                If Not System.IO.Directory.Exists(Scheduler.Global_Utils.FixPath(DDir)) Then
                    System.IO.Directory.CreateDirectory(Scheduler.Global_Utils.FixPath(DDir))
                End If

            Catch ex As Exception
                Global_Utils.WriteMon("Error", "Error creating output directory (" & DDir & ") for UnZip function: " & ex.Message)
                Exit Sub
            End Try

            ' ensure DDir is proper
            If Right(DDir, 1) <> Line Then DDir = DDir & Line


            Try
                ' If opening fails, the method returns before Instream is assigned, so the final
                ' Close is never reached with a null stream.
                Instream = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(System.IO.File.OpenRead(filename))
            Catch ex As Exception
                Global_Utils.WriteMon("Error", "Error setting up input stream for " & filename & ", " & ex.Message)
                Exit Sub
            End Try

            Try
                If password <> "" Then
                    Instream.Password = password
                End If
            Catch ex As Exception
                Global_Utils.WriteMon("Error", "Error setting password for zip, " & ex.Message)
            End Try

            Try
                ZipEntry = Instream.GetNextEntry

                While (ZipEntry IsNot Nothing)

                    ' Continue while there are entries in the zipped file

                    If IgnoreZipDirs Then
                        ' Flattening places every entry directly in DDir. Files with the same name
                        ' from different zip folders then land on the same path, and OverWrite
                        ' decides whether a later one replaces an earlier one.
                        FDir = ""
                    Else
                        FDir = Path.GetDirectoryName(ZipEntry.Name)
                    End If

                    FName = Path.GetFileName(ZipEntry.Name)

                    ' The check runs before any folder is created for the entry. An entry such as
                    ' "..\x.txt" therefore never causes a directory or file to appear outside
                    ' DDir, and GoTo 1000 moves straight on to the next entry.
                    If Not IsInsideFolder(Scheduler.Global_Utils.FixPath(DDir), Scheduler.Global_Utils.FixPath(DDir & FDir & "\" & FName)) Then
                        Global_Utils.WriteMon("Error", "Zip entry '" & ZipEntry.Name & "' resolves outside of output directory (" & DDir & "), entry skipped.")
                        GoTo 1000
                    End If

                    ' create any directory in the zip spec
                    If Not System.IO.Directory.Exists(Scheduler.Global_Utils.FixPath(DDir & FDir)) Then
                        Try
                            System.IO.Directory.CreateDirectory(Scheduler.Global_Utils.FixPath(DDir & FDir))
                        Catch ex As Exception
                            Global_Utils.WriteMon("Error", "Error creating zip file output directory (" & DDir & FDir & "), " & ex.Message)
                            Instream.Close()
                            Exit Sub
                        End Try
                    End If

                    Global_Utils.Application.DoEvents()

                    ' A directory entry like "docs/" has an empty file name. Its folder was
                    ' already created above, so nothing more is written for it.
                    If FName = "" Or ZipEntry.IsDirectory OrElse FName.ToLower = "thumbs.db" Then
                        ' nothing to extract for this entry
                    Else
                        ' uncompress a file
                        Try

                            ' An existing file is left untouched when OverWrite is False, and the
                            ' jump also skips the timestamp step, so its dates stay as they were.
                            If File.Exists(Scheduler.Global_Utils.FixPath(DDir & FDir & "\" & FName)) Then
                                If OverWrite = True Then
                                    ' create output file
                                    Outstream = New System.IO.BinaryWriter(System.IO.File.Create(Scheduler.Global_Utils.FixPath(DDir & FDir & "\" & FName)))
                                Else
                                    ' don't overwrite the file
                                    GoTo 1000
                                End If
                            Else
                                ' create output file it doesn't exist
                                Outstream = New System.IO.BinaryWriter(System.IO.File.Create(Scheduler.Global_Utils.FixPath(DDir & FDir & "\" & FName)))
                            End If
                        Catch ex As Exception
                            Global_Utils.WriteMon("Error", "Error creating zip output file (" & DDir & FDir & "\" & FName & "), " & ex.Message)
                            Instream.Close()
                            Exit Sub
                        End Try

                        ' transfer data in zip stream to output file
                        size = 2048
                        totalBytes = 0

                        Try
                            While True
                                Try
                                    ' After GetNextEntry, Read returns only the current entry's
                                    ' bytes and returns 0 at that entry's end, which ends the copy
                                    ' loop.
                                    size = Instream.Read(data, 0, data.Length)
                                Catch ex As Exception
                                    Global_Utils.WriteMon("Error", "Zip Read exception: " & ex.Message)
                                    ' A read failure ends the whole extraction and leaves the
                                    ' partly written file on disk.
                                    Outstream.Close()
                                    Instream.Close()
                                    Exit Sub
                                End Try
                                totalBytes += size
                                If size > 0 Then
                                    Outstream.Write(data, 0, size)
                                Else
                                    Exit While
                                End If
                            End While

                            Outstream.Close()
                        Catch ex As Exception
                            ' A write failure is logged and the output is closed. Processing still
                            ' continues to the timestamp step and then to the next entry.
                            Global_Utils.WriteMon("Error", "Error processing file " & ZipEntry.Name & ", size is " & size.ToString & ", and error is " & ex.Message)
                            Try
                                Outstream.Close()
                            Catch
                            End Try
                        End Try

                        ' set the output file date/time stamp accordingly
                        Try
                            Dim fi As New FileInfo(Scheduler.Global_Utils.FixPath(DDir & FDir & "\" & FName))
                            ' The timestamps are set after the writer is closed, because closing
                            ' or writing would otherwise replace the last-write time just applied.
                            fi.LastWriteTime = ZipEntry.DateTime
                            fi.CreationTime = ZipEntry.DateTime
                        Catch ex As Exception
                            Global_Utils.WriteMon("Error", "Error setting creation date for file '" & ZipEntry.Name & "', error is " & ex.Message)
                        End Try

                    End If
1000:
                    ' get next entry
                    Try
                        ' A failure fetching the next entry sets ZipEntry to Nothing, so the loop
                        ' ends as if the archive had no more entries.
                        ZipEntry = Instream.GetNextEntry
                    Catch ex As Exception
                        Global_Utils.WriteMon("Error", "Error in UnZipFile: " & ex.Message)
                        ZipEntry = Nothing
                    End Try



                End While
            Catch ex As Exception
                Global_Utils.WriteMon("Error", "Error unzipping " & filename & ", " & ex.Message & " on line " & Erl().ToString)
            End Try
            Instream.Close()
        End Sub

        ''' <summary>
        ''' GetFullPath resolves ".." segments before the comparison. A separator is appended to the
        ''' root so that "C:\out2\a" is not accepted as inside "C:\out". The comparison ignores
        ''' case, and any exception (for example from invalid path characters) returns False, which
        ''' causes the entry to be skipped.
        ''' </summary>
        Private Function IsInsideFolder(baseDir As String, target As String) As Boolean
            Try
                Dim root As String = Path.GetFullPath(baseDir)
                If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) AndAlso Not root.EndsWith(Path.AltDirectorySeparatorChar.ToString()) Then
                    root &= Path.DirectorySeparatorChar
                End If
                Dim full As String = Path.GetFullPath(target)
                Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
            Catch
                Return False
            End Try
        End Function

    End Module
End Namespace
