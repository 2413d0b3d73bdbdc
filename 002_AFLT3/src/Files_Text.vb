Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Shared file and config-list helpers. Read routines return 1 on success, 0 when the file is
''' absent and -1 after reporting an error.
''' </summary>
Module Files_Text

#Region "Load routines"
    'Read file into a string: return: <0=error; 0=file doesn't exist; 1=read successful
    Friend Function ReadTextFile(ByVal sPath As String, ByRef sFile As String) As Integer
        ' The reader is closed in Finally, so a failed read still releases the file.
        Dim reader As StreamReader = Nothing

        If FileExists(sPath, False) Then
            Try
                ' GetFileEncoding opens the file itself and can throw, but here that happens
                ' inside the Try, so it reports and returns -1.
                reader = My.Computer.FileSystem.OpenTextFileReader(sPath, GetFileEncoding(sPath))
                sFile = reader.ReadToEnd
                Return 1
            Catch ex As Exception
                ExMessage("Unable to read", sPath, ex.Message, True)
                Return -1
            Finally
                If reader IsNot Nothing Then
                    reader.Close() : reader.Dispose()
                End If
            End Try
        Else
            Return 0
        End If
    End Function

    'Read file into an array of strings: return: <0=error; 0=file doesn't exist; 1=read successful
    Friend Function ReadTextFile_Line(ByVal sPath As String, ByRef sFile() As String) As Integer
        Dim reader As StreamReader = Nothing

        If FileExists(sPath, False) Then
            Try
                reader = My.Computer.FileSystem.OpenTextFileReader(sPath, GetFileEncoding(sPath))
                ' Splits on CRLF only, so a file with LF endings comes back as one element, and a
                ' trailing CRLF leaves a final empty element.
                sFile = Split(reader.ReadToEnd, vbCrLf)
                Return 1
            Catch ex As Exception
                ExMessage("Unable to read", sPath, ex.Message, True)
                Return -1
            Finally
                If reader IsNot Nothing Then
                    reader.Close() : reader.Dispose()
                End If
            End Try
        Else
            Return 0
        End If
    End Function

    'Read file into a List(Of String): return: <0=error; 0=file doesn't exist; 1=read successful
    Friend Function ReadTextFile_List(ByVal sPath As String, ByRef listFile As List(Of String)) As Integer
        Dim reader As StreamReader = Nothing

        If FileExists(sPath, False) Then
            Try
                reader = My.Computer.FileSystem.OpenTextFileReader(sPath, GetFileEncoding(sPath))
                While Not reader.EndOfStream
                    ' Each line is trimmed and appended to the caller's list, which is not cleared
                    ' and must not be Nothing.
                    listFile.Add(reader.ReadLine.Trim)
                End While
                ReadTextFile_List = 1
            Catch ex As Exception
                ExMessage("Unable to read", sPath, ex.Message, True)
                ReadTextFile_List = -1
            Finally
                If reader IsNot Nothing Then
                    reader.Close() : reader.Dispose()
                End If
            End Try
        Else
            ReadTextFile_List = 0
        End If
        ' Runs after every outcome, including a missing file, so the UI can repaint between loads.
        System.Windows.Forms.Application.DoEvents()
    End Function

    ' Looks for text file encoding markers to determine file encoding - this is unreliable but the best that can be done at the moment
    ' there are no markers for UTF-8 without Byte Order Mark (BOM)
    Private Function GetEncoding(ByVal sPath As String) As Encoding
        Dim strm As FileStream = Nothing
        Dim fileBOM(3) As Byte
        Dim Enc As Encoding = System.Text.Encoding.Default
        If FileExists(sPath, False) Then
            Try
                strm = New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' Files shorter than four bytes never match and keep the ANSI default.
                If (strm.CanSeek) AndAlso (strm.Read(fileBOM, 0, 4) = 4) AndAlso _
                       (((fileBOM(0) = &HEF) AndAlso (fileBOM(1) = &HBB) AndAlso (fileBOM(2) = &HBF)) OrElse _
                        ((fileBOM(0) = &HFF) AndAlso (fileBOM(1) = &HFE)) OrElse _
                        ((fileBOM(0) = &HFE) AndAlso (fileBOM(1) = &HFF)) OrElse _
                        ((fileBOM(0) = &H0) AndAlso (fileBOM(1) = &H0) AndAlso (fileBOM(2) = &HFE) AndAlso (fileBOM(3) = &HFF))) Then
                    ' The UTF-8 marker keeps UTF-8; any other listed marker selects UTF-16 little-endian.
                    Enc = If(fileBOM(0) = &HEF, System.Text.Encoding.UTF8, System.Text.Encoding.Unicode)
                End If
            Catch
            Finally
                If strm IsNot Nothing Then strm.Close()
            End Try
        End If

        Return Enc
    End Function

    Public Function GetFileEncoding(ByVal filePath As String) As System.Text.Encoding
        ' With BOM detection on, CurrentEncoding is only set after the first Read; without a BOM
        ' it stays at the StreamReader default of UTF-8.
        Using stream As New System.IO.StreamReader(filePath, True)
            stream.Read()
            Return stream.CurrentEncoding
        End Using
    End Function

#End Region

#Region "Save routines"
    'Write string to file; always overwrite
    Friend Function WriteTextFile(ByVal sPath As String, ByRef sFile As String) As Boolean
        ' The backup mode comes from the module-wide fBackupFiles setting.
        Return WriteTextFile(sPath, sFile, False, fBackupFiles, Nothing)
    End Function

    'Write string to file; bAppend = false to overwrite file
    Friend Function WriteTextFile(ByVal sPath As String, ByRef sFile As String, ByRef bAppend As Boolean) As Boolean
        Return WriteTextFile(sPath, sFile, bAppend, fBackupFiles, Nothing)
    End Function

    'Write string to file: 0=no backup; positive: single backup file; negative: timestamped backup file
    Friend Function WriteTextFile(ByVal sPath As String, ByRef sFile As String, ByVal fBackup As Integer) As Boolean
        Return WriteTextFile(sPath, sFile, False, fBackup, Nothing)
    End Function

    'Write string to file: 0=no backup; positive: single backup file; negative: timestamped backup file; bAppend = false to overwrite file
    Friend Function WriteTextFile(ByVal sPath As String, ByRef sFile As String, ByRef bAppend As Boolean, ByVal fBackup As Integer) As Boolean
        Return WriteTextFile(sPath, sFile, bAppend, fBackup, Nothing)
    End Function

    'Write string to file: 0=no backup; positive: single backup file; negative: timestamped backup file; bAppend = false to overwrite file; Encoding type defined by caller
    Friend Function WriteTextFile(ByVal sPath As String, ByRef sFile As String, ByRef bAppend As Boolean, ByVal fBackup As Integer, ByVal enc As Encoding) As Boolean
        ' The backup is taken before writing, so it holds the previous contents.
        If fBackup = 0 OrElse (Not (BackupFile(sPath, fBackup > 0, False)) < 0) Then
            Try
                ' The encoding is taken from the file being replaced, so an existing file keeps
                ' its encoding; a new file gets the ANSI default.
                If enc Is Nothing Then enc = GetEncoding(sPath)
                My.Computer.FileSystem.WriteAllText(sPath, sFile, bAppend, enc)
                Return True
            Catch ex As Exception
                ExMessage("Unable to write", sPath, ex.Message, True)
            End Try
        End If
        Return False
    End Function

    'Write generic List(Of String) to file; always overwrite
    Friend Function WriteTextFile_List(ByVal sPath As String, ByRef listFile As List(Of String)) As Boolean
        Return WriteTextFile_List(sPath, listFile, False, fBackupFiles, Nothing)
    End Function

    'Write generic List(Of String) to file; bAppend = false to overwrite file
    Friend Function WriteTextFile_List(ByVal sPath As String, ByRef listFile As List(Of String), ByVal bAppend As Boolean) As Boolean
        ' This overload always asks for a timestamped backup instead of using fBackupFiles.
        Return WriteTextFile_List(sPath, listFile, bAppend, -1, Nothing)
    End Function

    'Write generic List(Of String) to file: 0=no backup; positive: single backup file; negative: timestamped backup file
    Friend Function WriteTextFile_List(ByVal sPath As String, ByRef listFile As List(Of String), ByVal fBackup As Integer) As Boolean
        Return WriteTextFile_List(sPath, listFile, False, fBackup, Nothing)
    End Function

    'Write generic List(Of String) to file: 0=no backup; positive: single backup file; negative: timestamped backup file; bAppend = false to overwrite file
    Friend Function WriteTextFile_List(ByVal sPath As String, ByRef listFile As List(Of String), ByVal bAppend As Boolean, ByVal fBackup As Integer) As Boolean
        Return WriteTextFile_List(sPath, listFile, bAppend, fBackup, Nothing)
    End Function

    'Write generic List(Of String) to file: 0=no backup; positive: single backup file; negative: timestamped backup file; always overwrite; Encoding type defined by caller
    Friend Function WriteTextFile_List(ByVal sPath As String, ByRef listFile As List(Of String), ByVal fBackup As Integer, ByVal enc As Encoding) As Boolean
        Return WriteTextFile_List(sPath, listFile, False, fBackup, enc)
    End Function

    'Write generic List(Of String) to file: 0=no backup; positive: single backup file; negative: timestamped backup file; bAppend = false to overwrite file; Encoding type defined by caller
    Friend Function WriteTextFile_List(ByVal sPath As String, ByRef listFile As List(Of String), ByVal bAppend As Boolean, ByVal fBackup As Integer, ByVal enc As Encoding) As Boolean
        Dim sw As StreamWriter = Nothing
        WriteTextFile_List = False

        If fBackup = 0 OrElse (Not (BackupFile(sPath, fBackup > 0, False)) < 0) Then
            Try
                Dim sDir As String = Path.GetDirectoryName(sPath)
                ' A bare file name gives an empty folder, which means the current folder, so
                ' nothing is created.
                If sDir <> "" AndAlso Not FolderExists(sDir) Then CreateFolder(sDir, False)
                If enc Is Nothing Then enc = GetEncoding(sPath)
                sw = My.Computer.FileSystem.OpenTextFileWriter(sPath, bAppend, enc)
                For Each Str As String In listFile
                    ' WriteLine ends every item, including the last, with a line terminator.
                    sw.WriteLine(Str)
                Next
                WriteTextFile_List = True
            Catch ex As Exception
                ExMessage("Unable to write", sPath, ex.Message, True)
            Finally
                If sw IsNot Nothing Then
                    sw.Close() : sw.Dispose()
                End If
            End Try
        End If
    End Function

#End Region

#Region "Xml read/write routines"

    Friend Function ReadXmlFile(ByVal sPath As String, ByRef doc As XmlDocument) As Integer
        Dim reader As StreamReader = Nothing
        Dim sXml As String

        If FileExists(sPath, False) Then
            Try
                reader = My.Computer.FileSystem.OpenTextFileReader(sPath, GetFileEncoding(sPath))
                sXml = reader.ReadToEnd
                ' With no resolver, external DTDs and entities are not fetched while loading.
                doc.XmlResolver = Nothing
                ' Loading from the decoded string keeps the encoding found by GetFileEncoding
                ' rather than the one in the XML declaration.
                doc.Load(New StringReader(sXml))
                ReadXmlFile = 1
            Catch ex As Exception
                ExMessage("Unable to read", sPath, ex.Message, True)
                ReadXmlFile = -1
            Finally
                If reader IsNot Nothing Then
                    reader.Close() : reader.Dispose()
                End If
            End Try
        Else
            ReadXmlFile = 0
        End If
        System.Windows.Forms.Application.DoEvents()
    End Function

#End Region

#Region "General file and string manipulation functions"

    'Ini file values
    Friend Function GetIniVar(ByVal sField As String, ByRef listVar As List(Of String)) As String
        GetIniVar = GetVarFromList(sField, listVar)
    End Function

    Friend Sub UpdateIniFile(ByVal sName As String, ByVal sValue As String, ByRef listini As List(Of String))

        Dim i As Integer
        For i = listini.Count - 1 To 0 Step -1
            If listini(i).StartsWith(sName & "=") Then
                listini(i) = sName & "=" & sValue
                Exit For
            End If
        Next i

        ' When the loop runs to the end without a match, i finishes at -1, which marks the name as
        ' not found.
        If i < 0 Then
            listini.Add(sName & "=" & sValue)
        End If
    End Sub

    'returns first instance of variable ignoring case
    Friend Function GetVarFromList(ByVal sField As String, ByRef listVar As List(Of String)) As String
        For i As Integer = 0 To listVar.Count - 1
            Dim sLine As String = listVar(i)
            ' The name must be followed by "=" after any spaces, so "Width" does not match a
            ' "Width2=" line.
            If sLine.StartsWith(sField, StringComparison.OrdinalIgnoreCase) AndAlso sLine.Substring(sField.Length).Trim.StartsWith("=") Then
                Return GetStringValue(sLine)
            End If
        Next
        Return ""
    End Function

    'Read/write text file items
    Friend Function FindCfgSection(ByRef listCfg As List(Of String), ByVal iStart As Integer, ByVal sSection As String) As Integer
        If Not sSection.StartsWith("[") Then sSection = "[" & sSection
        ' The function name is the loop variable. A full pass leaves it equal to Count, which is
        ' turned into -1.
        For FindCfgSection = iStart To listCfg.Count - 1
            If listCfg(FindCfgSection).StartsWith(sSection, StringComparison.OrdinalIgnoreCase) Then
                Exit For
            End If
        Next
        If FindCfgSection >= listCfg.Count Then FindCfgSection = -1

    End Function

    Friend Function FindCfgSectionEnd(ByRef listCfg As List(Of String), ByVal iStart As Integer) As Integer
        ' If iStart is the last line the loop never runs and iStart itself is returned. Example:
        ' header at 3 and next header at 7 gives 6.
        For FindCfgSectionEnd = iStart + 1 To listCfg.Count - 1
            If listCfg(FindCfgSectionEnd).StartsWith("[") Then
                Exit For
            End If
        Next
        Return FindCfgSectionEnd - 1
    End Function

    Friend Function FindCfgItem(ByRef listCfg As List(Of String), ByVal nSectionIndex As Integer, ByVal sItem As String) As Integer
        ' Returns 0 for an empty item name or an out-of-range section, a positive index when
        ' found, or minus the insert position when not found.
        FindCfgItem = 0
        If sItem <> "" Then
            If nSectionIndex >= 0 And nSectionIndex <= listCfg.Count - 1 Then
                For FindCfgItem = nSectionIndex + 1 To listCfg.Count - 1
                    ' The search stops at the next "[" header, so only the given section is
                    ' searched.
                    If ((listCfg(FindCfgItem).StartsWith(sItem, StringComparison.OrdinalIgnoreCase)) AndAlso (listCfg(FindCfgItem).Substring(sItem.Length).TrimStart.StartsWith("="))) OrElse (listCfg(FindCfgItem).StartsWith("[")) Then
                        Exit For
                    End If
                Next
                If FindCfgItem >= listCfg.Count OrElse listCfg(FindCfgItem).StartsWith("[") Then
                    ' Blank lines before the next header are skipped so a new item goes after the
                    ' last filled line. Example: section at 3, items at 4 and 5, blank at 6,
                    ' header at 7 gives -6. At end of list no backing up happens and -Count is
                    ' returned.
                    While FindCfgItem < listCfg.Count AndAlso FindCfgItem >= 1 AndAlso listCfg(FindCfgItem - 1).Trim = ""
                        FindCfgItem -= 1
                    End While
                    FindCfgItem = -FindCfgItem
                End If
            End If
        End If
    End Function

    Friend Function GetCfgItem(ByRef listCfg As List(Of String), ByVal iSectionIndex As Integer, ByVal sItem As String) As String
        'get string value of a config file item: return "" if not found
        Return GetCfgItem(listCfg, iSectionIndex, sItem, False)
    End Function

    Friend Function GetCfgItem(ByRef listCfg As List(Of String), ByVal iSectionIndex As Integer, ByVal sItem As String, ByVal bMayBeQuoted As Boolean) As String
        'get string value of a config file item: return "" if not found: return value may be string or numeric string
        'bMayBeQuoted = TRUE: if string is quoted, return value without quotes, trailing comments removed
        '                      if string is not quoted, any trailing comment is removed from the end of the value
        'bMayBeQuoted = FALSE: full line content after cfgItem=
        If iSectionIndex >= 0 Then
            Dim iIndex As Integer = FindCfgItem(listCfg, iSectionIndex, sItem)
            ' Zero and negative results from FindCfgItem both mean not found.
            If iIndex > 0 Then
                GetCfgItem = listCfg(iIndex)
                ' Appending "= " makes IndexOf always find a "=". Example: "Size = 12 // px" gives
                ' "12".
                GetCfgItem = GetCfgItem.Substring((GetCfgItem & "= ").IndexOf("=") + 1)
                ' Only the first line of an entry that holds CRLF is kept.
                GetCfgItem = GetCfgItem.Substring(0, (GetCfgItem & vbCrLf).IndexOf(vbCrLf))     'strip off any trailing comments
                GetCfgItem = GetCfgItem.Substring(0, (GetCfgItem & " //").IndexOf(" //")).Trim   'strip off any trailing comments
                If bMayBeQuoted Then StripQuotes(GetCfgItem)
                Return GetCfgItem.Trim
            End If
        End If
        Return ""
    End Function

    Friend Function GetCfgVarName(ByRef sCfg As String) As String
        Dim i As Integer = sCfg.IndexOf("=")
        If i > 0 Then
            Return sCfg.Substring(0, i).Trim
        Else
            Return ""
        End If
    End Function

    Friend Function GetStringValue(ByVal sLine As String, Optional ByVal bQuoted As Boolean = True) As String
        'input file format = "item= value" or item="value"
        'default: returns a quoted value without its quote marks and without anything after the closing quote (such as commas or trailing comments)
        Dim iStart, iEnd As Integer
        Dim i As Integer = sLine.IndexOf("=")
        If i >= 0 Then
            sLine = sLine.Substring(i + 1).Trim
            ' A line with no "=" leaves iStart and iEnd at 0, so "" is returned.
            iStart = 0 : iEnd = sLine.Length
            If bQuoted Then
                If sLine.StartsWith("""") Then
                    iStart = 1
                    ' Without a closing quote IndexOf gives -1, iEnd becomes 0 and "" is returned.
                    ' Example: name= "abc", x gives abc.
                    iEnd = sLine.Substring(1).IndexOf("""") + 1
                End If
            End If
        End If
        If iStart >= 0 And iEnd > iStart Then
            Return sLine.Substring(iStart, iEnd - iStart).Trim
        End If
        Return ""

    End Function

    Friend Function StripQuotes(ByRef sItem As String) As String
        If sItem.StartsWith("""") Then
            ' The opening quote is removed even when there is no closing quote.
            sItem = sItem.Substring(1)
            If sItem.EndsWith("""") Then sItem = sItem.Substring(0, sItem.Length - 1).Trim
        End If
        Return sItem
    End Function

    Friend Function GetNumericValue(ByRef sLine As String, ByVal bQuoted As Boolean) As Double
        'input file format = "item=value" or item="value"
        'bQuoted  = TRUE: if sLine is quoted, returns numeric value of string without quotes
        '                  if sLine is not quoted, returns numeric value up to first non-numeric character
        'bQuoted  = FALSE: returns numeric value of string after "="

        Return Val(GetStringValue(sLine, bQuoted))
    End Function

    Friend Function MakeInt(ByVal sNumber As String, ByVal sErrMsg As String) As Integer
        ' convert a numeric string to integer
        Return MakeInt(Val(sNumber), sErrMsg)
    End Function

    Friend Function MakeInt(ByVal dNumber As Double, ByVal sErrMsg As String) As Integer
        ' convert a double value to integer
        Try
            ' CInt rounds half to even, so 2.5 gives 2 and 3.5 gives 4. Values outside the Integer
            ' range throw and return 0.
            Return CInt(dNumber)
        Catch ex As Exception
            ' An empty message suppresses the report; a message starting with "*" uses generic
            ' wording.
            If sErrMsg <> "" Then
                If sErrMsg.StartsWith("*") Then sErrMsg = "The entered value"
                ExMessage(sErrMsg & " is/contains an invalid numeric quantity.", "", ex.Message, True)
            End If
            Return 0
        End Try
    End Function

#End Region

End Module
