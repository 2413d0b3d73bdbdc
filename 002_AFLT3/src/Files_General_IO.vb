Friend Module Files_General_IO
    ''' <summary>
    ''' Each value is matched as a file-name prefix or as a filter selector. The empty template
    ''' chooses the combined source filter in MakeFileFilter.
    ''' </summary>
    Friend Const TEMPLATE_ALL = ""
    Friend Const TEMPLATE_AIRCRAFT = "Aircraft"
    Friend Const TEMPLATE_AIRPORTS = "Airports"
    Friend Const TEMPLATE_FLIGHTPLANS = "Flightplans"
    Friend Const TEMPLATE_CFG = "AIFPCfg"
    Friend Const TEMPLATE_TRAFFIC = "Traffic"
    Friend Const TEMPLATE_MDL = "MDLs"
    Friend Const TEMPLATE_APFILEs = "APs"

    ''' <summary>
    ''' Read by BackupFile to choose copy, delete or nothing, and by MakeFileFilter to decide
    ''' whether to offer a .bak entry.
    ''' </summary>
    Friend fBackupFiles As Integer = 0 '<0 => delete old file; 0 => overwrite w/o backup; >0 => backup
    '
    ' =============================
    ' Class for filename actions
    ' =============================
    '
    ' GetFileToOpen(ByRef) - Open file dialog, return path
    '                  (Object, ByRef sInitialDirectory, sFilter) - br1
    '                  (Object, ByRef sInitialDirectory, sTemplate, sType) - br1
    '                  (Object, ByRef sInitialDirectory, bUpdate, sTemplate, sType, sTitle) - br1
    ' GetFileToOpen(String) - Open file dialog, return path (Object, sInitialDirectory) - br1
    ' GetFileToOpen         - Open file dialog, return path, setting textbox
    '                  (Object, textbox, sInitialDir, sFilter) - br1
    '                  (Object, textbox, sInitialDir, sTemplate, Type)
    ' GetFileForSave - Open save dialog, return path
    '                  (Object, ByRef sInitialDirectory, sInitialFile, sTemplate, sType, bOverwrite, callback) - br1
    '                  (Object, ByRef sInitialDirectory, bUpdate, sInitialFile, sTemplate, sType, bOverwrite, callback, sTitle) - br1
    ' ParseFilePath - Separate path into directory & filename
    '                  (Object, ByRef sDirectory, ByRef sFileName, ByRef sFileType) - br1 OK
    ' MakeFileFilter - create file filter for Open File dialog - br2
    ' GetLastPathElement - Pull last element from full path
    ' GetFileFolder - Pull folder-path from path
    ' GetFileType - Pull file type from path
    ' UniquePartOfFilename - Return last part of name
    ' GetFolder - get the folder from the input path
    ' MakeValidFolderName - Make sure a file name has no invalid chars
    ' FileExists - confirm that a file exists
    ' FolderExists - confirm that a directory exists
    ' CopyFile - copy a file
    ' CopyFiles_Wildcard - copy files in a folder
    ' CopyFolder - copy a folder
    ' CreateFolder - create a new folder
    ' DeleteFile - delete a file
    ' DeleteFiles - delete some files from a folder
    ' DeleteFilesInFolder - delete the files in a given folder
    ' DeleteFolder - delete a folder
    ' FolderEmpty - Is this folder empty?
    ' RenameFile - Rename a file
    ' DisableFile - Rename a file to disable it
    ' ReEnableFile - Rename it back after disabling
    ' BackupFile - backup a file
    ' ExMessage - return exception error msg
    '
    ' CheckSaveFileName(String) - Callback function to call just before saving
    ' ProcessQualify_Dir(ByRef String) - Directory qualifier procedure
    ' ProcessQualify_File(ByRef String) - File qualifier procedure

#Region "File Dialogs"

    '
    ' === GetFileToOpen() - Ask for file to open ===
    '
    ' Inputs:
    '       sInitialDirectory   - Full path for folder where file is to be found (Input/Output)
    '       (Optional) sFilter  - File filter string
    '       (Optional) sTemplate - First part of file name (e.g. "Route")
    '       (Optional) sType    - Last part of file name (e.g. "txt")
    Friend Function GetFileToOpen(ByRef sInitialDirectory As String, _
                               Optional ByVal bUpdate As Boolean = False, Optional ByVal sTemplate As String = "", _
                               Optional ByVal sType As String = "", Optional ByRef sTitle As String = "") As String
        Dim fd As New OpenFileDialog
        GetFileToOpen = ""
        Try
            ' Set initial dir
            If FolderExists(sInitialDirectory) Then fd.InitialDirectory = sInitialDirectory

            Try
                ' Adjust for pathological types
                If sType.StartsWith(".") Then sType = sType.Substring(1)

                ' Set filter
                fd.Filter = MakeFileFilter(sTemplate, sType)

                ' Set title
                If sTitle <> "" Then fd.Title = sTitle

                ' Read path
                If fd.ShowDialog = DialogResult.OK Then
                    GetFileToOpen = fd.FileName
                    ' Save path
                    If bUpdate Then ParseFilePath(GetFileToOpen, sInitialDirectory, Nothing, Nothing)
                Else
                    ' "" means cancelled or failed, and callers cannot tell these apart.
                    GetFileToOpen = "" ' No file chosen
                End If

            Catch ex As Exception
                ExMessage("Unable to open selected file.", "", ex.Message)
            End Try

        Catch ex As Exception ' bozo can't access a file
            MsgBox("Your access privileges do not include """ & sInitialDirectory & """. If you are not the Administrator, try running as Administrator.")
        End Try
        fd.Dispose()
    End Function

    ' GetPath - Gets or sets the path from/in a textbox
    Friend Function GetFileToOpen(ByRef tbPath As TextBox, ByRef sInitialDir As String, ByVal sFilter As String, _
                              ByVal bCheckExists As Boolean, Optional ByRef sTitle As String = "") As String
        Dim fd As New OpenFileDialog
        fd.InitialDirectory = sInitialDir
        fd.Filter = sFilter
        fd.CheckFileExists = bCheckExists

        ' Set title
        If sTitle <> "" Then fd.Title = sTitle

        ' Read path
        If fd.ShowDialog = DialogResult.OK Then
            GetFileToOpen = fd.FileName
            If GetFileToOpen <> "" Then
                ' This overload always moves sInitialDir to the chosen file's folder.
                ParseFilePath(GetFileToOpen, sInitialDir, Nothing, Nothing)
                If Not tbPath Is Nothing Then tbPath.Text = GetFileToOpen
            Else
                GetFileToOpen = ""
            End If
            fd.Dispose()

        Else ' Pass back previous value, if tb is given
            If Not tbPath Is Nothing Then
                GetFileToOpen = tbPath.Text
            Else
                GetFileToOpen = ""
            End If
        End If

    End Function

    '
    ' Make file filter (bgl, zip, csv, xml, cfg, mdl)
    '
    Friend Function MakeFileFilter(ByVal sTemplate As String, ByVal sType As String) As String
        Dim sFilter As String = ""
        Dim sFilter_F As String

        ' These two templates are checked before sType, so any type passed with them is ignored.
        If sTemplate = TEMPLATE_MDL Then
            sFilter = "MDL/BGL Files (*.mdl;*.bgl)|*.mdl;*.bgl"

        ElseIf sTemplate = TEMPLATE_APFILEs Then
            sFilter = "XML/BGL Files (*.xml;*.bgl)|*.xml;*.bgl"

        ElseIf sType.StartsWith("*") Then 'presume star-dot followed by a list of filetypes
            '
            ' Initialize filter
            '
            If sTemplate = "" Then
                ' The description's opening parenthesis is closed by the next step. Whether
                ' "*.bgl" or "*.zip" appears here decides which patterns are appended below.
                sFilter = "AIFP Source Files (Flightplans*.txt;Traffic*.bgl; *.zip"

            ElseIf sTemplate = TEMPLATE_AIRCRAFT Then
                sFilter = "Aircraft/Traffic Files (Aircraft*.txt; *.bgl"

            Else
                sFilter = "FP Text Files (Flightplans*.txt; *.zip"
            End If

            ' Add type filter
            If sTemplate = TEMPLATE_AIRCRAFT Then
                sFilter &= ")|Aircraft*.txt;"
            Else
                sFilter &= ")|Flightplans*.txt;"
            End If

            ' Add .bgl and/or .zip
            If sFilter.IndexOf("*.bgl") >= 0 Then sFilter &= "Traffic*.bgl"
            If sFilter.IndexOf("*.zip") >= 0 Then sFilter &= ";*.zip"

            ' Specific type
            sFilter_F = sTemplate & "*.txt"
            sFilter &= "|" & sTemplate & " files (" & sFilter_F & ")|" & sFilter_F

            If sFilter.IndexOf("*.bgl") >= 0 Then      ' Add bgl?
                sFilter_F = "Traffic*.bgl"
                sFilter &= "|Traffic files (" & sFilter_F & ")|" & sFilter_F
            End If

            If sFilter.IndexOf("*.zip") >= 0 Then      ' Add zip?
                sFilter_F = "*.zip"
                sFilter &= "|Compressed files (" & sFilter_F & ")|" & sFilter_F
            End If

        ElseIf sType.Equals("cfg", StringComparison.OrdinalIgnoreCase) Then
            sFilter = "FS Config files (*.cfg)|*.cfg"

        ElseIf sType.Equals("csv", StringComparison.OrdinalIgnoreCase) Then
            sFilter = "CSV files (*.csv)|*.csv"

        ElseIf sType <> "" Then              ' Add backup file type to filter & type/template
            sFilter_F = sTemplate & "*." & sType                                ' Filter for chosen folder
            sFilter = sTemplate & " files (" & sFilter_F & ")|" & sFilter_F     ' Add template filter 
            ' The backup entry is offered only when fBackupFiles <= 0 and the template is not
            ' Traffic.
            If fBackupFiles <= 0 And sTemplate <> TEMPLATE_TRAFFIC Then         ' Add backup option if not f-bak
                sFilter &= "|Backup files (" & sTemplate & "*.bak)|" & sTemplate & "*.bak"
            End If
            ' Compiled .bgl types get no extra "All .bgl files" entry.
            If Not sType.Equals("bgl", StringComparison.OrdinalIgnoreCase) Then ' Add all?
                sFilter &= "|All ." & sType & " files (*." & sType & ")|*." & sType
            End If
        End If

        ' last part: Add option for all files
        If sFilter <> "" Then sFilter &= "|"
        Return sFilter & "All files (*.*)|*.*"
    End Function
    '
    '
    '
    Public Function CheckSaveFileName_Standard(ByVal sPath As String, ByVal sTemplate As String) As String

        Dim sDirectory = ""
        ' sFileType starts as Nothing so ParseFilePath leaves the extension on sFile. The prefixed
        ' name below then keeps its type.
        Dim sFile = "", sFileType As String = Nothing
        ParseFilePath(sPath, sDirectory, sFile, sFileType)

        If Not sFile.StartsWith(sTemplate, StringComparison.OrdinalIgnoreCase) Then
            Dim sType As String
            Dim vbResult As Integer
            If sTemplate = TEMPLATE_FLIGHTPLANS Then
                vbResult = MsgBox("Companion aircraft and airport files cannot be saved under this name.  Do you wish to save just the flight plan file?", _
                                  MsgBoxStyle.YesNo)
                ' For flight plans the first question is inverted. Yes means save as typed and is
                ' mapped to No, so no prefix is added. No leads to the prefix question, which can
                ' still cancel.
                If vbResult = MsgBoxResult.No Then
                    vbResult = MsgBox("Prepend entered file name with """ & sTemplate & "_""?", MsgBoxStyle.YesNoCancel)
                ElseIf vbResult = MsgBoxResult.Yes Then
                    vbResult = MsgBoxResult.No
                End If

            Else
                If sTemplate = TEMPLATE_TRAFFIC Then
                    sType = "compiled traffic"
                Else
                    sType = (sTemplate & "  ").Trim.ToLower & " text"
                End If
                vbResult = MsgBox("By convention, " & sType & " files have names begining with """ & sTemplate & """.  Do you wish this name to be prepended?", _
                                 MsgBoxStyle.YesNoCancel)
            End If
            ' An empty return tells the caller to abandon the save. A No answer falls through and
            ' returns the path unchanged.
            If vbResult = MsgBoxResult.Cancel Then
                sPath = ""
            ElseIf vbResult = MsgBoxResult.Yes Then
                ' ParseFilePath returns the folder without a trailing separator, so one is added
                ' here. With template "Traffic", "C:\FP\abc.bgl" becomes "C:\FP\Traffic_abc.bgl".
                ' A bare name stays relative.
                If sDirectory <> "" Then sDirectory &= "\"
                sPath = sDirectory & sTemplate & "_" & sFile
            End If
        End If
        Return sPath
    End Function

#End Region

#Region "Folder Dialog"
    '
    ' Bring up folder selection dialog
    '
    '       (By Ref) sInitialDirectory - Initial directory name (Input/Output)
    Friend Function BrowseFolders(ByRef sInitialDirectory As String, ByRef sDescription As String) As String
        Dim fd As New FolderBrowserDialog
        BrowseFolders = ""

        If sDescription <> "" Then fd.Description = sDescription

        Try                 ' sloppy
            fd.SelectedPath = sInitialDirectory
            ' Read path
            If fd.ShowDialog = DialogResult.OK Then
                ' Stays "" when the user cancels.
                BrowseFolders = fd.SelectedPath
            End If
        Catch ex As Exception ' bozo can't access a file
            MsgBox("Your access privileges do not include """ & sInitialDirectory & """. If you are not the Administrator, try running as Administrator.")
        End Try

        fd.Dispose()
    End Function
#End Region

    '
    ' Bring up save file dialog
    '
    ' Parameters:
    '       (By Ref) sInitialDirectory - Initial directory name (Input/Output)
    '       (Optional) sTitle - Title for this dialog box
    Friend Function GetFileForSave(ByRef sInitialDirectory As String, ByVal bUpdate As Boolean, _
                                 ByVal sInitialFile As String, ByVal sTemplate As String, ByRef sType As String, _
                                 ByVal bOverwrite As Boolean, ByRef callForCheck As CheckSaveFileName, _
                                 Optional ByRef sTitle As String = "") As String

        Dim dlgSave As New SaveFileDialog
        dlgSave.InitialDirectory = sInitialDirectory
        dlgSave.OverwritePrompt = bOverwrite
        ' The process's current directory is restored after the dialog closes.
        dlgSave.RestoreDirectory = True
        If sTitle <> "" Then dlgSave.Title = sTitle
        ' sType is ByRef, so the caller also receives the type without its dot.
        If sType.StartsWith(".") Then sType = sType.Substring(1)
        If sType <> "" Then dlgSave.DefaultExt = sType
        dlgSave.Filter = MakeFileFilter(sTemplate, sType)

        ' Bring up dialog
        If sInitialFile <> "" Then
            dlgSave.FileName = sInitialFile
        Else
            ' An empty name is seeded with the template and "_", for example "Traffic_", to follow
            ' the naming convention.
            dlgSave.FileName = sTemplate & "_"
        End If
        ' "" means the user cancelled.
        GetFileForSave = ""

        If dlgSave.ShowDialog = DialogResult.OK Then
            GetFileForSave = dlgSave.FileName
            ' The caller's check may change the name, or return "" to abandon the save.
            If callForCheck IsNot Nothing Then GetFileForSave = callForCheck(GetFileForSave)
            ' Save path
            If bUpdate AndAlso GetFileForSave <> "" Then ParseFilePath(GetFileForSave, sInitialDirectory, Nothing, Nothing)
        End If
        dlgSave.Dispose()
    End Function

    '
    ' Parse a file path into folder, name & type
    '
    Friend Sub ParseFilePath(ByRef sPath As String, _
                              ByRef sDirectory As String, ByRef sFileName As String, ByRef sFileType As String)
        ' Passing Nothing for an output skips it. An empty string requests it. When sFileType is
        ' Nothing, the extension stays on sFileName, so "C:\FP\Traffic_a.bgl" gives
        ' "Traffic_a.bgl" and "C:\FP".
        If sPath <> "" Then
            Dim sExt As String = System.IO.Path.GetExtension(sPath)
            ' GetExtension includes the dot; only the bare type is passed back.
            If sExt <> "" Then sExt = sExt.Substring(1)
            Dim sfName As String = System.IO.Path.GetFileNameWithoutExtension(sPath)
            If Not sFileName Is Nothing Then sFileName = sfName
            If Not sFileType Is Nothing Then
                sFileType = sExt
            Else
                If Not sFileName Is Nothing AndAlso sExt <> "" Then sFileName &= "." & sExt
            End If

            If Not sDirectory Is Nothing Then sDirectory = System.IO.Path.GetDirectoryName(sPath)
        Else
            If Not sFileType Is Nothing Then sFileType = ""
            If Not sFileName Is Nothing Then sFileName = ""
            If Not sDirectory Is Nothing Then sDirectory = ""
        End If
    End Sub
    '
    ' ========= Get last part of full path ==========
    '
    Friend Function GetLastPathElement(ByRef sPath As String) As String
        If sPath <> "" Then
            Return System.IO.Path.GetFileName(sPath)
        Else
            Return ""
        End If
    End Function
    '
    ' === Function to get directory from full path
    '
    Friend Function GetFileFolder(ByRef sPath As String) As String
        If sPath <> "" Then
            GetFileFolder = System.IO.Path.GetDirectoryName(sPath)
            ' GetDirectoryName returns Nothing for a root such as "C:\", which is returned as "".
            If GetFileFolder Is Nothing Then GetFileFolder = ""
        Else
            GetFileFolder = ""
        End If
    End Function
    '
    ' === Function to get type from full path
    '
    Friend Function GetFileType(ByRef sPath As String) As String
        If sPath <> "" Then
            GetFileType = System.IO.Path.GetExtension(sPath)
            If GetFileType Is Nothing Then GetFileType = ""
            ' GetExtension includes the dot, so "a\b.TXT" yields "TXT".
            If GetFileType.StartsWith(".") Then GetFileType = GetFileType.Substring(1)
        Else
            GetFileType = ""
        End If
    End Function
    '
    ' === Procedure to find characters unique to a string ===
    '
    Friend Function UniquePartOfFilename(ByRef sPath As String, ByVal sStartsWith As String, ByVal bFileType As Boolean) As String
        Dim i As Integer, uName As String = "", uType As String = ""

        If sStartsWith <> "" Then
            uName = GetLastPathElement(sPath)
            ' Only the last dot starts the type, so "a.b.txt" keeps "a.b" as the name.
            i = uName.LastIndexOf(".")
            If i >= 0 Then
                If bFileType Then uType = uName.Substring(i)
                uName = uName.Substring(0, i)
            End If
            ' With prefix "Traffic_" and bFileType True, "C:\x\Traffic_Air.bgl" gives "Air.bgl". A
            ' name without the prefix comes back without its type. An empty prefix returns "".
            If uName.StartsWith(sStartsWith, StringComparison.OrdinalIgnoreCase) Then uName = uName.Substring(sStartsWith.Length) & uType
        End If

        Return uName
    End Function
    '
    ' === Method to get folder from filename ===
    '
    Friend Function GetFolder(ByVal sPath As String) As String
        Dim i As Integer = sPath.LastIndexOf("\")
        ' With no "\", the cut falls at the first ":". "C:file.txt" gives "C:" and "C:\a\b.txt"
        ' gives "C:\a". A bare name gives "".
        If i < 0 Then i = sPath.IndexOf(":")
        If i >= 0 Then
            GetFolder = sPath.Substring(0, i)
        Else
            GetFolder = ""
        End If
    End Function
    '
    ' === Return a string of valid filename characters from the input argument ===
    '
    Friend Function MakeValidFolderName(ByVal sName As String) As String

        Dim iInvalidFNameChars() As Char = System.IO.Path.GetInvalidFileNameChars
        ' The loop walks backwards so that removing a character never shifts the positions still
        ' to be checked. Separators and ":" are invalid file-name characters, so "A/B:C" becomes
        ' "ABC".
        For n = sName.Length - 1 To 0 Step -1
            If iInvalidFNameChars.Contains(sName.Chars(n)) Then sName = sName.Substring(0, n) & sName.Substring(n + 1)
        Next
        Return sName
    End Function
    '
    ' === Procedure to check if a file exists ===
    '
    Friend Function FileExists(ByRef sPath As String) As Boolean
        Return FileExists(sPath, False)
    End Function
    ' With message
    Friend Function FileExists(ByRef sPath As String, ByVal bMsg As Boolean) As Boolean

        FileExists = False
        ' An empty path is simply False, with no message even when bMsg is set.
        If sPath <> "" Then
            Try
                If My.Computer.FileSystem.FileExists(sPath) Then
                    FileExists = True
                Else
                    If bMsg Then MsgBox("Can't find file """ & sPath & """")
                End If
            Catch ex As Exception
                If bMsg Then ExMessage("Unable to access file", sPath, ex.Message)
            End Try
        End If
    End Function

    '
    ' === Procedure to check if a folder exists ===
    '
    Friend Function FolderExists(ByRef sFolder As String) As Boolean
        Return FolderExists(sFolder, False)
    End Function
    ' With message
    Friend Function FolderExists(ByRef sFolder As String, ByVal bMsg As Boolean) As Boolean

        ' An empty folder name is simply False, with no message even when bMsg is set.
        FolderExists = False
        If sFolder <> "" Then
            Try
                If My.Computer.FileSystem.DirectoryExists(sFolder) Then
                    FolderExists = True
                Else
                    If bMsg Then MsgBox("Can't find folder """ & sFolder & """")
                End If
            Catch ex As Exception
                If bMsg Then ExMessage("Unable to access folder", sFolder, ex.Message)
            End Try
        End If
    End Function
    '
    ' === Procedure to move a file ===
    '
    Friend Sub MoveFile(ByVal sPath As String, ByVal sFolder_Dest As String, ByVal bMsg As Boolean)
        ' A missing file is skipped silently.
        If FileExists(sPath) Then
            Try
                ' Prepending "\" makes the found index land one past the last separator in sPath,
                ' so the substring is the bare file name. A path with no separator gives index 0
                ' and keeps the whole name. An existing destination file is overwritten.
                My.Computer.FileSystem.MoveFile(sPath, sFolder_Dest & "\" & sPath.Substring(("\" & sPath).LastIndexOf("\")), True)
            Catch ex As Exception
                If bMsg Then ExMessage("Unable to move file", sPath, ex.Message)
            End Try
        End If
    End Sub
    '
    ' Move files
    '
    Friend Sub MoveFiles(ByVal sFolder_Source As String, ByVal sFolder_Dest As String, ByVal sMask As String, ByVal bMsg As Boolean)

        ' validate input
        If FolderExists(sFolder_Source) Then

            ' An empty mask moves every file, but only from the top level.
            If sMask = "" Then sMask = "*.*"
            Dim sPath As String
            For Each sPath In My.Computer.FileSystem.GetFiles(sFolder_Source, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, sMask)
                MoveFile(sPath, sFolder_Dest, bMsg)
            Next
        End If

    End Sub
    '
    ' === Procedure to copy a file ===
    '
    Friend Function CopyFile(ByVal sFile_Source As String, ByVal sFile_Dest As String) As Integer
        Return CopyFile(sFile_Source, sFile_Dest, False)
    End Function
    ' With message
    Friend Function CopyFile(ByVal sFile_Source As String, ByVal sFile_Dest As String, ByVal bMsg As Boolean) As Integer
        Try
            If FileExists(sFile_Source, False) Then
                ' An existing destination file is overwritten.
                My.Computer.FileSystem.CopyFile(sFile_Source, sFile_Dest, True)
                ' Returns 1 when copied, 0 when the source is missing and -1 on error.
                Return 1
            Else
                If bMsg Then MsgBox("File """ & sFile_Source & """ not found.")
                Return 0
            End If
        Catch ex As Exception
            ' Copy errors are always shown. bMsg only governs the not-found message.
            ExMessage("Unable to copy files", sFile_Source, ex.Message)
            Return -1
        End Try
    End Function

    ' Copy file to folder, manipulating filename
    Friend Function CopyFileToFolder(ByVal sFile_Source As String, ByVal sFolder_Dest As String, bMsg As Boolean) As Integer
        Return CopyFile(sFile_Source, sFolder_Dest & "\" & System.IO.Path.GetFileName(sFile_Source), bMsg)
    End Function

    '
    ' === Procedure to copy files ===
    '
    Friend Function CopyFiles(ByRef sFolder_Source As String, ByVal sFolder_Dest As String, ByVal bMsg As Boolean) As Integer
        Try
            If FolderExists(sFolder_Source, False) Then
                For Each sPath As String In My.Computer.FileSystem.GetFiles(sFolder_Source, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly)
                    ' The destination keeps the part of each path after the source folder,
                    ' including its leading "\". With source "C:\A" and dest "D:\B", "C:\A\x.txt"
                    ' goes to "D:\B\x.txt". So neither folder should end with a separator.
                    My.Computer.FileSystem.CopyFile(sPath, sFolder_Dest & sPath.Substring(sFolder_Source.Length), True)
                    ' The message loop runs between copies to keep the window responsive. User
                    ' actions can run in the middle of the loop.
                    Application.DoEvents()
                Next
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            ExMessage("Unable to copy files.", "", ex.Message)
            ' The first failure stops the loop. Files already copied stay copied.
            Return -1
        End Try
    End Function
    '
    ' === Procedure to copy files, with wildcards ===
    '
    Friend Function CopyFiles_Wildcard(ByRef sFolder_Source As String, ByVal sFolder_Dest As String, ByVal sWildcards As String) As Integer
        If FolderExists(sFolder_Source) And FolderExists(sFolder_Source) Then
            Dim sPath As String

            Try
                If sWildcards = "" Then sWildcards = "*.*"
                For Each sPath In My.Computer.FileSystem.GetFiles(sFolder_Source, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, sWildcards)
                    My.Computer.FileSystem.CopyFile(sPath, sFolder_Dest & sPath.Substring(sFolder_Source.Length), True)
                    Application.DoEvents()
                Next
                Return 1
            Catch ex As Exception
                ExMessage("Unable to copy files.", "", ex.Message)
                Return -1
            End Try
        Else
            Return 0
        End If
    End Function

    ' Copy a list of files to a folder
    ' - returns file that could not be copied (or String.Empty if no errors) 
    Friend Function CopyFiles_List(ByRef listFiles As List(Of String), ByVal sFolder_Dest As String) As String
        Dim n As Integer
        Dim sFailedFiles As String = ""
        For n = 0 To listFiles.Count - 1
            ' Only the last failing file is kept, so earlier failures are not reported. A missing
            ' source also counts as a failure.
            If CopyFile(listFiles(n), sFolder_Dest & "\" & GetLastPathElement(listFiles(n))) <= 0 Then sFailedFiles = listFiles(n)
            Application.DoEvents()
        Next
        Return sFailedFiles
    End Function

    '
    ' === Function to create a new folder ===
    '
    Friend Function CreateFolder(ByRef sFolder As String, ByVal bDeleteOld As Boolean) As Boolean
        Try
            ' A new folder is created when none exists, or when bDeleteOld is set and the old one
            ' was deleted. An existing folder is kept when bDeleteOld is False or its deletion
            ' fails. True is returned in both cases.
            If Not (FolderExists(sFolder, False) AndAlso (Not bDeleteOld OrElse Not DeleteFolder(sFolder, False, True))) Then
                My.Computer.FileSystem.CreateDirectory(sFolder)
            End If
            Return True
        Catch ex As Exception
            ExMessage("Unable to create folder", sFolder, ex.Message)
            Return False
        End Try
    End Function

    '
    ' === Copy a folder ===
    '
    Friend Function CopyFolder(ByRef sFolder_Source As String, ByVal sFolder_Dest As String, ByVal bMsg As Boolean) As Boolean
        Dim bSuccess As Boolean = False
        Try
            If FolderExists(sFolder_Source, False) Then
                ' Files in an existing destination are overwritten and the folders are merged.
                My.Computer.FileSystem.CopyDirectory(sFolder_Source, sFolder_Dest, True)
                bSuccess = True
            Else
                If bMsg Then MsgBox("Folder """ & sFolder_Source & """ not found.")
            End If
        Catch ex As Exception
            ExMessage("Unable to copy files", sFolder_Source, ex.Message)
        End Try
        Return bSuccess
    End Function
    '
    ' === Copy all the folders in sFolder_Source to sFolder_Dest that meet bOverwrite requirement (if)
    '
    Friend Function CopyFolders(ByVal sFolder_Source As String, ByVal sFolder_Dest As String, ByVal sMask As String, _
                       ByVal bOverwrite As Boolean, ByVal bMsg As Boolean) As Boolean
        Dim sFolder, sFolder_D As String
        CopyFolders = True
        If FolderExists(sFolder_Source, False) Then
            ' An empty mask matches every subfolder.
            If sMask = "" Then sMask = "*"
            For Each sFolder In My.Computer.FileSystem.GetDirectories(sFolder_Source, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, sMask)
                sFolder_D = sFolder_Dest & "\" & GetLastPathElement(sFolder)
                If (bOverwrite OrElse Not FolderExists(sFolder_D, False)) _
                   Or My.Computer.FileSystem.GetDirectories(sFolder_Source, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly).Count = 0 Then
                    CopyFolders = CopyFolder(sFolder, sFolder_D, bMsg)
                    ' The first failed copy stops the loop and returns False.
                    If Not CopyFolders Then Exit For
                End If
                Application.DoEvents()
            Next
        Else
            CopyFolders = False
        End If

    End Function
    '
    '
    ' Check if folder has files in it
    '
    Friend Function FolderEmpty(ByVal sFolder As String) As Boolean
        Dim n As Integer
        If FolderExists(sFolder) Then
            If My.Computer.FileSystem.GetDirectories(sFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly).Count <> 0 _
               OrElse My.Computer.FileSystem.GetFiles(sFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly).Count <> 0 Then
                n = 0
            Else
                n = 1
            End If
        Else
            ' A folder that does not exist counts as empty.
            n = 1
        End If
        Return n <> 0
    End Function
    '
    ' === Procedure to delete a file ===
    '
    Friend Function DeleteFile(ByRef sPath As String, ByVal bRecycle As Boolean) As Integer
        Try
            ' A missing file returns 0 without a message. Recycled deletes can still raise the
            ' shell's own error dialog.
            If FileExists(sPath, False) Then
                If bRecycle Then
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(sPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                Else
                    My.Computer.FileSystem.DeleteFile(sPath)
                End If
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            ExMessage("Unable to delete", sPath, ex.Message)
            Return -1
        End Try
    End Function

    Friend Function DeleteFile_AllDialogs(ByRef sPath As String, ByVal bRecycle As Boolean) As Integer
        Try
            If FileExists(sPath, False) Then
                If bRecycle Then
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(sPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                Else
                    ' With all dialogs shown the user can cancel the delete. The library then
                    ' throws by default, which is caught and returns -1.
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(sPath, Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                End If
                Return 1
            Else
                MsgBox("The file """ & sPath & """ was not found.")
                Return 0
            End If
        Catch ex As Exception
            ExMessage("Unable to delete", sPath, ex.Message)
            Return -1
        End Try
    End Function
    '
    ' === Procedure to delete files from a folder ===
    '
    Friend Function DeleteFiles(ByVal sFolder As String, ByVal sMask As String, ByVal bRecycle As Boolean) As Boolean
        Dim sPath As String
        If FolderExists(sFolder, False) Then
            If sMask = "" Then sMask = "*.*"
            ' Nothing is caught here, so an error reaches the caller. Files deleted before it stay
            ' deleted.
            For Each sPath In My.Computer.FileSystem.GetFiles(sFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, sMask)
                If bRecycle Then
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(sPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                Else
                    My.Computer.FileSystem.DeleteFile(sPath)
                End If
                Application.DoEvents()
            Next
            Return True
        Else
            Return False
        End If
    End Function
    '
    ' === Procedure to delete files in a given folder ===
    '
    Friend Function DeleteFilesInFolder(ByVal sFolder As String, ByVal so As Microsoft.VisualBasic.FileIO.SearchOption, ByVal bRecycle As Boolean) As Integer
        Try
            If FolderExists(sFolder, False) Then
                ' With SearchOption.AllDirectories, files in subfolders are deleted too, but the
                ' folders themselves remain.
                For Each sPath As String In My.Computer.FileSystem.GetFiles(sFolder, so)
                    If bRecycle Then
                        Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(sPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                    Else
                        Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(sPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                    End If
                    Application.DoEvents()
                Next
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            ExMessage("Unable to delete files from folder", sFolder, ex.Message)
            Return -1
        End Try
    End Function
    '
    ' === Procedure to delete Folders in a given folder ===
    '
    Friend Function DeleteFoldersInFolder(ByVal sFolder As String, ByVal so As Microsoft.VisualBasic.FileIO.SearchOption, ByVal bRecycle As Boolean) As Integer
        Try
            If FolderExists(sFolder, False) Then
                For Each sPath As String In My.Computer.FileSystem.GetDirectories(sFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly)
                    If bRecycle Then
                        ' Each top-level subfolder is removed with everything in it.
                        My.Computer.FileSystem.DeleteDirectory(sPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                    Else
                        My.Computer.FileSystem.DeleteDirectory(sPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                    End If
                    Application.DoEvents()
                Next
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            ExMessage("Unable to delete files from folder", sFolder, ex.Message)
            Return -1
        End Try
    End Function
    '
    ' === Procedure to rename a file ===
    '
    Friend Function RenameFile(ByVal sPath_Old As String, ByRef sName_New As String) As Integer
        RenameFile = 0
        If FileExists(sPath_Old, False) Then
            Dim sPath_New As String
            ' The target name is built beside the old file. sName_New must be a bare name, because
            ' RenameFile takes a name, not a path.
            sPath_New = System.IO.Path.GetDirectoryName(sPath_Old) & "\" & sName_New
            ' Any file already holding the new name goes to the recycle bin first, since renaming
            ' onto an existing file throws. It is gone even if the rename then fails.
            DeleteFile(sPath_New, True)
            Try
                My.Computer.FileSystem.RenameFile(sPath_Old, sName_New)
                RenameFile = 1
            Catch ex As Exception
                ExMessage("Unable to rename", sPath_Old, ex.Message)
                RenameFile = -1
            End Try
        End If
    End Function
    '
    ' === Rename a folder ===
    '
    Friend Function RenameFolder(ByVal sPath_Old As String, ByRef sName_New As String, ByVal bDeleteNew As Boolean) As Integer
        RenameFolder = 0
        Dim sPath_New As String
        sPath_New = System.IO.Path.GetDirectoryName(sPath_Old) & "\" & sName_New
        If FolderExists(sPath_Old) Then
            Try
                ' The rename goes ahead when the target is absent, or when bDeleteNew is set and
                ' the target was recycled. Otherwise the user is told the name exists and 0 is
                ' returned.
                If Not (FolderExists(sPath_New, False) AndAlso Not (bDeleteNew AndAlso DeleteFolder(sPath_New, True, True))) Then
                    Try
                        My.Computer.FileSystem.RenameDirectory(sPath_Old, sName_New)
                        RenameFolder = 1
                    Catch ex As Exception
                        ExMessage("Unable to rename", sPath_Old, ex.Message)
                        RenameFolder = -1
                    End Try
                Else
                    ExMessage("Unable to rename", sPath_Old, """" & sName_New & """ already exists")
                End If
            Catch ex As Exception
                ExMessage("Unable to delete", sPath_Old, "")
                RenameFolder = -1
            End Try
        Else
            ExMessage("Unable to rename", sPath_Old, "File doesn't exist")
        End If
    End Function
    '
    ' === Protocol to rename a file to disable it ===
    '
    Friend Function DisableFile(ByVal sPath As String, ByVal sExt As String) As Integer
        ' The suffix is appended to the whole file name, so "Traffic_a.bgl" becomes
        ' "Traffic_a.bgl.xxx". sExt is expected to include its leading dot.
        If sExt = "" Then sExt = ".xxx"
        If Not sPath.EndsWith(sExt, StringComparison.OrdinalIgnoreCase) Then
            Return RenameFile(sPath, System.IO.Path.GetFileName(sPath) & sExt)
        Else
            ' A file already carrying the suffix counts as disabled and is left alone.
            Return 1
        End If
    End Function
    '
    ' === Protocol to rename a file to re-enable it ===
    '
    Friend Function ReEnableFile(ByVal sPath As String) As Integer
        ' Either the enabled or the disabled path may be passed. Only the ".xxx" suffix is handled
        ' here.
        If sPath.EndsWith(".xxx", StringComparison.OrdinalIgnoreCase) Then
            sPath = sPath.Substring(0, sPath.Length - 4)
        End If
        ' Returns 0 when no disabled copy exists.
        Return RenameFile(sPath & ".xxx", System.IO.Path.GetFileName(sPath))
    End Function
    '
    ' === Procedure to backup a file ===
    '
    Friend Function BackupFile(ByRef sPath As String) As Integer
        Return BackupFile(sPath, False, False)
    End Function

    '
    ' === Procedure to backup a file with extended options ===
    Friend Function BackupFile(ByRef sPath As String, ByVal bAlwaysBackup As Boolean, ByVal bNumbered As Boolean) As Integer
        Dim sBackupFile As String
        Try
            BackupFile = 0
            If FileExists(sPath) Then
                ' fBackupFiles > 0 (or bAlwaysBackup) copies to "name.ext.bak". fBackupFiles < 0
                ' sends the original to the recycle bin. 0 does nothing and returns 0.
                If fBackupFiles > 0 Or bAlwaysBackup Then
                    sBackupFile = sPath & ".bak"
                    If bNumbered Then
                        Dim n As Integer, i As Integer = -1
                        ' Numbered backups scan "name.ext.bak*" and take the highest numeric
                        ' suffix. A plain ".bak" fails to parse and counts as 0. With only
                        ' "x.txt.bak" present the new copy is "x.txt.bak1". With "x.txt.bak3" also
                        ' present it is "x.txt.bak4". With none it is plain "x.txt.bak".
                        For Each sFN As String In My.Computer.FileSystem.GetFiles(System.IO.Path.GetDirectoryName(sPath), Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, System.IO.Path.GetFileName(sBackupFile) & "*")
                            Integer.TryParse((sFN & "").Substring(sBackupFile.Length), n)
                            If n > i Then i = n
                            Application.DoEvents()
                        Next
                        If i >= 0 Then sBackupFile &= (i + 1).ToString
                    End If
                    ' An unnumbered backup overwrites any earlier .bak of the same file.
                    My.Computer.FileSystem.CopyFile(sPath, sBackupFile, True)
                    Return 1
                ElseIf fBackupFiles < 0 Then
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(sPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                    Return 1
                End If
            End If
        Catch ex As Exception
            ExMessage("Unable to backup", sPath, ex.Message)
            BackupFile = -1
        End Try
    End Function

    ' === Procedure to delete a folder ===
    Friend Function DeleteFolder(ByVal sFolder As String, ByVal bRecycle As Boolean, ByVal bMsg As Boolean) As Boolean
        Try
            ' True is returned when the folder is missing or deleted. False is returned only when
            ' deletion throws.
            DeleteFolder = False
            If FolderExists(sFolder, False) Then
                If bRecycle Then
                    My.Computer.FileSystem.DeleteDirectory(sFolder, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                Else
                    My.Computer.FileSystem.DeleteDirectory(sFolder, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                End If
            End If
            Return True
        Catch ex As Exception
            If bMsg Then ExMessage("Unable to delete folder", sFolder, ex.Message)
        End Try
    End Function
    '
    ' Exception message
    '
    Friend Function ExMessage(ByVal sUnable As String, ByVal sItem As String, ByVal sExMessage As String, _
                               Optional ByVal bMsgBox As Boolean = True) As String
        If sItem <> "" Then sItem = " """ & sItem & """."
        ' ExMessage("Unable to delete", "C:\a.txt", "Access denied") gives "Unable to delete
        ' "C:\a.txt"." then a blank line, then "(ExMessage: Access denied)". The text is returned
        ' even when no box is shown.
        Dim sMsg As String = sUnable & sItem & vbCrLf & vbCrLf & "(ExMessage: " & sExMessage & ")"
        If bMsgBox Then MsgBox(sMsg, MsgBoxStyle.Critical)
        Return sMsg
    End Function

    ' Save-file name check callback
    Public Delegate Function CheckSaveFileName(ByVal sFile As String) As String

	' Process qualification delegates
	Public Delegate Function ProcessQualify_Dir(ByRef sPath As String) As Integer
	Public Delegate Function ProcessQualify_File(ByRef sPath As String) As Integer

End Module
