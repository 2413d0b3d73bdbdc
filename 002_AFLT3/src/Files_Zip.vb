Imports Ionic.Zip
Friend Module Files_Zip
    Friend listZipsChecked As New List(Of String)
    '-- bCheckContents: if .zip files < ~50 confirm that they have a header and are not corrupted. This can take a long time for large files (.gz files > 1 min)
    '-- however, if large files then header is checked quickly
    Friend Function IsZip(ByVal sFile As String, ByVal bCheckContents As Boolean, ByVal bMsg As Boolean) As Boolean
        ' False is also the result when the file is missing or the test throws.
        IsZip = False

        Try
            If FileExists(sFile, False) Then
                '-- check contents only if not already confirmed
                If bCheckContents Then
                    '-- if Zip is on the list of those already checked THEN do NOT recheck
                    If listZipsChecked.IndexOf(sFile) >= 0 Then
                        bCheckContents = False
                    Else
                        '-- file has not been checked yet - add it to the list of checked files then do it!
                        listZipsChecked.Add(sFile)
                    End If
                End If
                IsZip = ZipFile.IsZipFile(sFile, bCheckContents)
                '-- a file that failed is checked again next time
                If Not IsZip Then listZipsChecked.Remove(sFile)
                If Not IsZip And bMsg Then MsgBox("The file """ & sFile & """ is not a .zip file type that can be extracted by this application.")
            Else
                If bMsg Then MsgBox("The file """ & sFile & """ does not exist")
            End If
        Catch ex As Exception
            If bMsg Then ExMessage("Unable to test file", sFile, ex.Message, True)
        End Try

    End Function

    Friend Function ZipFolder(ByVal sFolder As String, ByVal sFile_Compressed As String, ByVal bMsg As Boolean) As Boolean
        Try
            Using zipIn As New ZipFile
                ' GetFiles takes only the top-level files, so subfolders are not added.
                For Each sFile As String In IO.Directory.GetFiles(sFolder)
                    zipIn.AddFile(sFile)
                Next
                zipIn.Save(sFile_Compressed)
            End Using

            Return True
        Catch ex As Exception
            If bMsg Then
                ExMessage("Unable to zip folder", sFolder, ex.Message, True)
                Return False
            End If
        End Try
    End Function

    Friend Function UnzipFile(ByVal sFile_Compressed As String, ByVal sFolder As String, ByVal bMsg As Boolean) As Integer
        UnzipFile = 0
        If FileExists(sFile_Compressed, bMsg) Then
            Try

                Using zip As ZipFile = ZipFile.Read(sFile_Compressed)
                    Dim e As ZipEntry

                    ' here, we extract every entry, but we could extract conditionally
                    ' based on entry name, size, date, checkbox status, etc.  
                    For Each e In zip
                        ' Existing files are overwritten, as in the other extract calls.
                        If EntryStaysInFolder(sFolder, e.FileName) Then e.Extract(sFolder, ExtractExistingFileAction.OverwriteSilently)
                        ' This is set inside the loop, so an archive with no entries returns
                        ' 0, the same as a missing file. Otherwise it returns 1 on success and
                        ' -1 on any exception.
                        UnzipFile = 1
                    Next
                End Using
            Catch ex As Exception
                If bMsg Then
                    ExMessage("Unable to unzip file", sFile_Compressed, ex.Message, True)
                End If
                UnzipFile = -1

            End Try
        Else
            UnzipFile = 0
        End If
    End Function

    Friend Function UnzipFile_List(ByVal sFile_Compressed As String, ByVal sFolder As String, ByRef listEntries As List(Of String), ByVal bMsg As Boolean) As Integer
        UnzipFile_List = 0
        If FileExists(sFile_Compressed, bMsg) Then
            Try

                Using zip As ZipFile = ZipFile.Read(sFile_Compressed)
                    Dim e As ZipEntry

                    For Each e In zip
                        ' Names are compared in backslash form and case-sensitively, so
                        ' listEntries must hold names as ListZippedFiles returns them, such as
                        ' "maps\a.txt".
                        If listEntries.Contains(e.FileName.Replace("/", "\")) AndAlso EntryStaysInFolder(sFolder, e.FileName) Then
                            e.Extract(sFolder, ExtractExistingFileAction.OverwriteSilently)
                        End If
                    Next
                    UnzipFile_List = 1
                End Using
            Catch ex As Exception
                If bMsg Then
                    ExMessage("Unable to unzip file", sFile_Compressed, ex.Message, True)
                End If
                UnzipFile_List = -1

            End Try
        Else
            UnzipFile_List = 0
        End If
    End Function

    Friend Function UnzipFile_Selected(ByVal sFile_Compressed As String, ByVal sFolder_ExtractTo As String, ByVal sFolder_ExtractFrom As String, ByVal sSelected As String, ByVal bMsg As Boolean) As Integer
        UnzipFile_Selected = 0
        If FileExists(sFile_Compressed, bMsg) Then
            If Not sFolder_ExtractFrom Is Nothing Then
                ' Archive paths use forward slashes, so the folder passed to SelectEntries
                ' must use them too.
                sFolder_ExtractFrom = sFolder_ExtractFrom.Replace("\", "/")
            End If
            Try
                Using zip As ZipFile = ZipFile.Read(sFile_Compressed)
                    For Each e As ZipEntry In zip.SelectEntries(sSelected, sFolder_ExtractFrom)
                        If EntryStaysInFolder(sFolder_ExtractTo, e.FileName) Then
                            ' OverwriteSilently replaces files already in the target folder
                            ' without prompting.
                            e.Extract(sFolder_ExtractTo, ExtractExistingFileAction.OverwriteSilently)
                        End If
                    Next
                    UnzipFile_Selected = 1
                End Using
            Catch ex As Exception
                If bMsg Then
                    ExMessage("Unable to unzip file", sFile_Compressed, ex.Message, True)
                End If
                UnzipFile_Selected = -1
            End Try
        Else
            UnzipFile_Selected = 0
        End If
    End Function

    Friend Function UnzipFile_Folder(ByVal sFile_Compressed As String, ByVal sFolder_ExtractTo As String, _
                                   ByVal sFolder_toUnzip As String, _
                                   ByVal bFilesOnly As Boolean, _
                                   ByVal bMsg As Boolean) As Integer

        UnzipFile_Folder = 0

        If FileExists(sFile_Compressed, bMsg) Then
            Try
                '-- 7/23/13: updated to include all subfolders, not just selected subfolder
                '-- zip folders in the zip file ALWAYS end in the separator character '\' or '/' , depending on the source,
                '-- example: "Tax Maps\VB_examples\"
                '-- 'folder_toUnzip' often contains backslashes so may need to be converted to forward slashes to replace them.
                sFolder_toUnzip = sFolder_toUnzip.Replace("\", "/") '-- note this could cause a problem on case-sensitive systems where both / and \ are valid
                '-- folder names in a zip file always include the final separator (\ or /)
                If Not sFolder_toUnzip.EndsWith("/") Then sFolder_toUnzip &= "/"
                Using zip As ZipFile = ZipFile.Read(sFile_Compressed)
                    '-- zipentry looks like "tax maps/VB_examples/*"
                    For Each e As String In zip.EntryFileNames
                        '-- select only those with the specific sfolder and are valid subfolders (vs any files in the target folder)
                        If e.StartsWith(sFolder_toUnzip, StringComparison.OrdinalIgnoreCase) _
                        AndAlso Not (bFilesOnly AndAlso e.Length <= sFolder_toUnzip.Length) _
                        AndAlso EntryStaysInFolder(sFolder_ExtractTo, e) Then

                            zip.Item(e).Extract(sFolder_ExtractTo, ExtractExistingFileAction.OverwriteSilently)
                        End If

                    Next
                    UnzipFile_Folder = 1
                End Using
            Catch ex As Exception
                If bMsg Then
                    ExMessage("Unable to unzip folder", sFile_Compressed, ex.Message, True)
                End If
                UnzipFile_Folder = -1
            End Try
        Else
            UnzipFile_Folder = 0
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the entry, resolved against sFolder, lands inside it. Example:
    ''' sFolder "C:\out" with entry "../x.txt" resolves to "C:\x.txt\", which does not start
    ''' with "C:\out\", so it returns False. An empty or Nothing folder means the current
    ''' directory.
    ''' </summary>
    Private Function EntryStaysInFolder(ByVal sFolder As String, ByVal sEntryName As String) As Boolean
        Dim sBase As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(sFolder), ".", sFolder))
        ' The trailing separator stops "C:\out" from matching a target such as
        ' "C:\out2\a.txt".
        If Not sBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then sBase &= IO.Path.DirectorySeparatorChar
        Dim sTarget As String = IO.Path.GetFullPath(IO.Path.Combine(sBase, sEntryName.Replace("/", "\")))
        ' Adding the separator to the target too lets an entry that resolves to the folder
        ' itself, such as "./", equal sBase and pass.
        If Not sTarget.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then sTarget &= IO.Path.DirectorySeparatorChar
        Return sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Function ListZippedFolders(ByVal sFile_Compressed As String, ByVal bMsg As Boolean) As Generic.List(Of String)
        ListZippedFolders = New Generic.List(Of String)

        If FileExists(sFile_Compressed, bMsg) Then
            Try
                Using zip As ZipFile = ZipFile.Read(sFile_Compressed)

                    '-- zipentry looks like "tax maps/VB_examples/*"
                    For Each e As ZipEntry In zip
                        ' here, we list the folders only
                        If e.FileName.EndsWith("/") Then ListZippedFolders.Add(e.FileName.Substring(0, e.FileName.Length - 1).Replace("/", "\"))
                    Next
                End Using
            Catch ex As Exception
                If bMsg Then
                    ExMessage("Unable to list entries in zipped file", sFile_Compressed, ex.Message, True)
                End If
            End Try
        End If
    End Function

    Friend Function ListZippedFiles(ByVal sFile_Compressed As String, ByVal bMsg As Boolean) As Generic.List(Of String)
        ListZippedFiles = New Generic.List(Of String)

        If FileExists(sFile_Compressed, bMsg) Then
            Try
                Using zip As ZipFile = ZipFile.Read(sFile_Compressed)

                    '-- zipentry looks like "tax maps/VB_examples/*"
                    For Each e As ZipEntry In zip
                        ' This uses the backslash form that UnzipFile_List expects in
                        ' listEntries.
                        If Not e.FileName.EndsWith("/") Then ListZippedFiles.Add(e.FileName.Replace("/", "\"))
                    Next
                End Using
            Catch ex As Exception
                If bMsg Then
                    ExMessage("Unable to list entries in zipped file", sFile_Compressed, ex.Message, True)
                End If
            End Try
        End If
    End Function

    Friend Function CreateZip(ByVal sFile_Compressed As String, ByVal sFolderToZip As String, ByVal bDeleteOld As Boolean, ByVal bMsg As Boolean) As Boolean
        Try
            ' An existing archive is replaced only when bDeleteOld is set and DeleteFile
            ' returns 0 or more. Otherwise nothing is written, yet the function still returns
            ' True.
            If Not FileExists(sFile_Compressed) OrElse (bDeleteOld AndAlso DeleteFile(sFile_Compressed, False) >= 0) Then
                Using zip As ZipFile = New ZipFile
                    ' The empty archive path puts the folder's contents at the root of the
                    ' archive, not under the folder name.
                    zip.AddDirectory(sFolderToZip, "")
                    zip.Save(sFile_Compressed)
                End Using
            End If
            Return True
        Catch ex As Exception
            ExMessage("Unable to create .zip file", sFile_Compressed, ex.Message, True)
            Return False
        End Try
    End Function
End Module
