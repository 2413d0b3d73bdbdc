Imports System.Net

''' <summary>
''' Checks a remote control file for newer releases and offers to download the listed zip archive,
''' using one shared asynchronous download routine with a stall timer and retries. CheckForUpdate
''' stores the caller's flags and starts DownloadFile for the control file. When that finishes,
''' Downloaded_Control parses it, and Download_Update compares the release number and may start a
''' second DownloadFile whose result reaches Downloaded_Update. Every detail of the current download
''' lives in module-level fields, so a new DownloadFile call overwrites the previous one's URL, path
''' and callback. DownloadFileAsync, DownloadProgress, TimedOut and DownloadComplete drive the
''' WebClient and end by invoking the stored callback with the saved path, or an empty string on
''' failure.
''' </summary>
Module Download
    Private sZipName As String
    Private sZipSave As String
    Private sConfirm As String

    Private sInstructions As String = "To install the update, unzip the archive (.zip) file into your Airfield Lights Toolkit folder.  "
    Private sProblem As String = "There was a problem running the Auto Update. Please try again later.  " & _
        "If the problem persists, please report it in the Airfield Lights Toolkit support forum."
    Private sCorrupt As String = "The update control file on the Airfield Lights Toolkit server appears to be corrupt.  " & _
        "If this situation persists, please post a notice in the fsDeveloper support forum."
    Private sRemotePath As String = "http://updates.example/Applications/AFLT"
    ''' <summary>
    ''' Fixed local copy of the control file; Downloaded_Control reads it and then deletes it.
    ''' </summary>
    Private sPath_Control As String = Application.StartupPath & "\UpdateControl.txt"

    ''' <summary>
    ''' These flags are copied in CheckForUpdate because Downloaded_Control runs later, as a
    ''' callback, and cannot receive them as arguments.
    ''' </summary>
    Private bGeneral As Boolean
    Private bDevelopment As Boolean
    Private bNoUpdateOnStartup_Chk As Boolean
    Private bNoUpdateOnStartup_Var As Boolean

    ''' <summary>
    ''' The timer exists only while a download is active, so its absence means a new download can be
    ''' started.
    ''' </summary>
    Friend Function IsDownloadReady() As Boolean
        Return tmrDownload Is Nothing
    End Function

    Friend Sub CheckForUpdate(ByVal bNoUpdateOnStartup_Chk_ As Boolean, ByRef bNoupdateOnStartup_Var_ As Boolean, _
                              ByVal bConfirm As Boolean, ByVal bGeneral_ As Boolean, ByVal bDevelopment_ As Boolean)
        bGeneral = bGeneral_
        bDevelopment = bDevelopment_
        bNoUpdateOnStartup_Chk = bNoUpdateOnStartup_Chk_
        ' The ByRef value is only copied; the field is never written back to the caller's
        ' variable.
        bNoUpdateOnStartup_Var = bNoupdateOnStartup_Var_

        ' A non-empty sConfirm does two jobs: it becomes the progress-bar label passed to
        ' DownloadFile, and it marks a check the user asked for, which enables the "up to date"
        ' and failure messages.
        If bConfirm Then
            sConfirm = "AFLTUpdate"
        Else
            sConfirm = ""
        End If

        ' Returns at once; parsing happens in Downloaded_Control once the download ends.
        DownloadFile(sRemotePath & "/Control.txt", sPath_Control, AddressOf Downloaded_Control, sConfirm, "")
    End Sub

    Private Sub Downloaded_Control(ByVal sPath As String)
        Dim nReturn As Integer
        Dim n As Integer
        Dim x As Integer
        Dim sArchive As String = ""
        Dim sCollect As New List(Of String)
        Dim sDisplay As String = ""
        ' VB treats an empty string as equal to Nothing here, so the empty path sent after a
        ' failed or timed-out download exits.
        If sPath = Nothing Then Exit Sub

        If ReadTextFile_List(sPath_Control, sCollect) > 0 Then
            nReturn = 0

            If bGeneral Then ' Find the General Release
                ' Scans from the last line backward, so the last matching line wins. If none
                ' matches, the loop leaves n at -1, which is reported as corrupt (-2). Appending a
                ' space keeps Substring valid when "=" is the final character: "Archive=" gives
                ' "", which Download_Update treats as nothing to offer.
                For n = sCollect.Count - 1 To 0 Step -1
                    If sCollect(n).StartsWith("Archive", StringComparison.OrdinalIgnoreCase) Then
                        x = sCollect(n).IndexOf("=")
                        If x > 0 Then sArchive = (sCollect(n) & " ").Substring(x + 1).Trim()
                        Exit For
                    End If
                Next
                If n >= 0 Then
                    nReturn = Download_Update(sArchive, "General")
                Else
                    nReturn = -2
                End If
            End If

            ' A development release is only looked for when the general check returned 0, meaning
            ' nothing newer and no error.
            If nReturn = 0 And bDevelopment Then ' Check for Development Release
                For n = sCollect.Count - 1 To 0 Step -1
                    If sCollect(n).StartsWith("Development Release", StringComparison.OrdinalIgnoreCase) Then
                        x = sCollect(n).IndexOf("=")
                        If x > 0 Then sArchive = (sCollect(n) & " ").Substring(x + 1).Trim()
                        Exit For
                    End If
                Next
                If n >= 0 Then
                    nReturn = Download_Update(sArchive, "Development")
                Else
                    nReturn = -2
                End If
            End If

            ' AndAlso keeps the question from appearing unless an update was offered but not taken
            ' (-1) and the start-up check settings call for asking.
            If nReturn = -1 AndAlso (bNoUpdateOnStartup_Chk And Not bNoUpdateOnStartup_Var) AndAlso _
               MsgBox("Do you wish to continue checking for updates at start-up?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                Common.bNoCheckForUpdate = True
            End If

            ' Codes from Download_Update: 0 nothing newer, 1 download started or archive already
            ' present, -1 declined or failed to start, -2 bad control entry.
            If nReturn = 0 Then
                If sConfirm <> "" Then sDisplay = "Airfield Lights Toolkit is up to date"
            ElseIf nReturn = -2 Then
                sDisplay = sCorrupt
            End If
        Else
            If sConfirm <> "" Then sDisplay = "Airfield Lights Toolkit is having difficulty downloading the update control file.  Please try again later."
        End If

        If sConfirm <> "" And sDisplay <> "" Then
            MsgBox(sDisplay)
        End If
        DeleteFile(sPath_Control, False)
    End Sub

    Private Sub Downloaded_Update(ByVal sPath As String)
        ' sPath is empty after any failure, so the offer to install follows only a completed
        ' download; End terminates the whole application at once.
        If sPath <> "" AndAlso MsgBox("The archive file """ & sZipName & """ has been placed in your Airfield Lights Toolkit folder.  Do you wish to close Airfield Lights Toolkit and install the new version now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            MsgBox(sInstructions & vbCrLf & vbCrLf & "Airfield Lights Toolkit will now close.")
            End
        End If
    End Sub

    Private Function Download_Update(ByVal sRelease As String, ByVal sType As String) As Integer
        Dim m As String = ""
        Dim nReturn As Integer
        Dim n As Integer
        Dim sMsg As String


        ' Only entries under the Downloads folder are accepted; the 10-character prefix is
        ' stripped next.
        If sRelease.StartsWith("Downloads/", StringComparison.OrdinalIgnoreCase) Or sRelease.StartsWith("Downloads\", StringComparison.OrdinalIgnoreCase) Then
            ' Drops the prefix and the last four characters, the ".zip" extension:
            ' "Downloads/AFLT3103.zip" gives "AFLT3103".
            sZipName = sRelease.Substring(10, sRelease.Length - 14)
            ' Starts just before the first "(" (or at the last character) and walks back over
            ' digits and dots. For "AFLT3103", n stops at index 3 ('T'), so m becomes "3103".
            n = (sZipName & "(").IndexOf("(") - 1
            While n > 0 AndAlso (IsNumeric(sZipName.Chars(n)) Or sZipName.Chars(n) = ".")
                n -= 1
            End While
            ' If the name does not end in digits, the whole release string is used instead.
            If n <= sZipName.Length - 2 Then
                m = sZipName.Substring(n + 1)
            Else
                m = sRelease
            End If

            ' Inserts dots: "312" becomes "3.12", and "3103" becomes "3.1.03".
            If m.Length = 3 Then
                m = m.Substring(0, 1) & "." & m.Substring(1, 2)
            ElseIf m.Length > 3 Then
                m = m.Substring(0, 1) & "." & m.Substring(1, 1) & "." & m.Substring(2)
            End If

            ' The comparison is ordinal, character by character: "3.1.03" beats "3.1.02(f)"
            ' because '3' > '2' at the sixth position.
            If String.Compare(m, "3.1.02(f)", StringComparison.OrdinalIgnoreCase) > 0 Then

                sZipSave = Application.StartupPath & "\" & sZipName & ".zip"
                ' Rejects names whose resolved path would leave the startup folder, for example
                ' ones containing "..".
                If Not IsInFolder(sZipSave, Application.StartupPath) Then
                    MsgBox(sCorrupt)
                    Return -2
                End If
                nReturn = -1

                sMsg = sType & " Release " & m
                ' An archive already on disk is not downloaded again.
                If Not FileExists(sZipSave) Then
                    If MsgBox(sMsg & " is available." & vbCrLf & vbCrLf & "Do you wish to download it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        ' True means the transfer started; the outcome arrives later in
                        ' Downloaded_Update.
                        If DownloadFile(sRemotePath & "/" & Replace(sRelease, "\", "/"), sZipSave, AddressOf Downloaded_Update, sConfirm, "") Then
                            nReturn = 1
                        Else
                            nReturn = -1
                        End If
                    End If
                Else
                    If sConfirm <> "" Then
                        If MsgBox("You have previously downloaded " & sMsg & " which is the latest release, but have not yet installed it. Do you wish to close " & _
                                  "Airfield Lights Toolkit and install it now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            MsgBox(sInstructions & vbCrLf & vbCrLf & "Airfield Lights Toolkit will now close.")
                            End
                        Else
                            nReturn = -1
                        End If
                    Else
                        ' An unconfirmed start-up check stays silent about an archive that is
                        ' already present.
                        nReturn = 1
                    End If
                End If
            Else
                nReturn = 0

            End If
        Else
            ' An empty entry means no release is listed; anything else without the Downloads
            ' prefix is treated as corrupt.
            If sRelease <> "" Then
                MsgBox(sCorrupt)
                nReturn = -2
            Else
                nReturn = 0
            End If
        End If
        Return nReturn
    End Function

    Private Function IsInFolder(ByVal sFile As String, ByVal sFolder As String) As Boolean
        Try
            ' GetFullPath resolves relative segments, and the trailing separator stops "C:\App"
            ' from matching "C:\AppOther\x". Invalid paths throw and yield False.
            Dim sBase As String = IO.Path.GetFullPath(sFolder).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Return IO.Path.GetFullPath(sFile).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Receives the saved path on success, or "" after failure, cancellation or a time-out.
    ''' </summary>
    Friend Delegate Sub AfterDownload(ByVal sPath As String)
    Friend tmrDownload As Timer = Nothing
    Private wc As System.Net.WebClient = Nothing
    Private bNoConnect As Boolean = False

    Private bIsZip As Boolean
    ''' <summary>
    ''' Set to MAX_RETRYS when a download starts and reduced on each completion; -1 means no further
    ''' attempts.
    ''' </summary>
    Private nReTrys As Integer = -1
    Private Const MAX_RETRYS As Integer = 2

    ''' <summary>
    ''' Milliseconds without any progress before TimedOut fires.
    ''' </summary>
    Private Const TIMEOUT As Integer = 15000
    Private sMsg_NoConnection As String
    Private pFinish As AfterDownload
    Private sURL As String
    Private sPath_Save As String
    Private sServer As String
    Private sMsg_Link As String
    ''' <summary>
    ''' Progress-bar label; when empty, no progress bar and no connection error boxes are shown.
    ''' </summary>
    Private sPB As String

    Friend Function DownloadFile(ByVal sURL_ As String, ByVal sPath_Save_ As String, ByRef pFinish_ As AfterDownload, ByVal sPB_ As String, _
                                 Optional ByVal sServer_ As String = "") As Boolean
        sURL = sURL_
        sPath_Save = sPath_Save_
        pFinish = pFinish_
        sMsg_Link = sMsg_Link
        sPB = sPB_
        sServer = sServer_

        If sServer = "" Then sServer = "Airfield Lights Toolkit"
        Dim nBegin As Integer = If(sURL.StartsWith("http://", StringComparison.OrdinalIgnoreCase), 7, 0)
        sMsg_NoConnection = "Unable to establish communication with " & sServer & " server " & _
            sURL.Substring(0, (sURL & "/").Substring(nBegin).IndexOf("/") + nBegin) & "."

        Dim sErr As String = ""

        Try
            bNoConnect = False
            nReTrys = MAX_RETRYS
            ' Only a WebException is caught; True is returned when the asynchronous start did not
            ' throw one.
            sErr = "*"

            DownloadFileAsync()

            If sPB <> "" Then ProgressBar.NewProgressBar_2(1, "Downloading " & sPB, "DownloadFile", ProgressBarStyle.Marquee, False)
            sErr = ""
        Catch exW As System.Net.WebException
            sErr = "*"
            If exW.Status = WebExceptionStatus.ConnectFailure Then
                If sPB <> "" Then sErr = sMsg_NoConnection
            Else
                If sPB <> "" Then sErr = sMsg_NoConnection & vbCrLf & vbCrLf & exW.Message
            End If
            ' "*" marks a failure that stays silent because no progress label was given.
            If sErr <> "*" Then MsgBox(sErr, MsgBoxStyle.Critical)
        End Try
        Return sErr = ""
    End Function

    ''' <summary>
    ''' Cancels the WebClient, closes the progress bar, and reports failure to the callback with "".
    ''' </summary>
    Private Sub TimedOut(ByVal sender As Object, ByVal e As EventArgs)
        ClearTimer(tmrDownload)
        wc.CancelAsync()
        If sPB <> "" Then ProgressBar.CloseProgressBar_2()
        MsgBox("The " & sServer & " server did not respond. " & sMsg_Link)
        pFinish.Invoke("")
    End Sub

    Private Sub DownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        If tmrDownload IsNot Nothing Then tmrDownload.Stop()

        Dim sErr As String

        ' A cancelled download is not retried.
        If e.Cancelled Then
            sErr = "Download cancelled"
            nReTrys = -1
        Else
            nReTrys -= 1
            sErr = "*"
            If e.Error IsNot Nothing Then
                sErr = sMsg_NoConnection & "  Description of problem: " & vbCrLf & vbCrLf & e.Error.ToString()
                nReTrys = -1
            ElseIf bIsZip AndAlso Not IsZip(sPath_Save, True, False) Then
                If nReTrys < 0 Then
                    sErr = "Difficulties have been encountered downloading the file.  " & MAX_RETRYS + 1 & " unsuccessful attempts have been made.  " & _
                           "Please try again later"
                End If
            Else
                nReTrys = -1
                sErr = ""
            End If
        End If

        ' Removes the partial or invalid file after any failure, silent ones included.
        If sErr <> "" Then DeleteFile(sPath_Save, False)

        ' DownloadComplete checks tmrDownload before it retries or calls the callback.
        If tmrDownload IsNot Nothing Then
            If nReTrys >= 0 Then
                DownloadFileAsync()
            Else
                If sPB <> "" Then ProgressBar.CloseProgressBar_2()
                If sErr <> "" Then
                    ' Clearing the path makes the callback see a failure.
                    sPath_Save = ""
                    If sErr <> "*" Then MsgBox(sErr & ".")
                End If
                ClearTimer(tmrDownload)
                pFinish.Invoke(sPath_Save)
            End If
        End If
    End Sub

    Private Sub DownloadProgress(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        ' Each piece received restarts the time-out, so only a download that stalls times out.
        If tmrDownload IsNot Nothing Then tmrDownload.Stop() : tmrDownload.Start()
    End Sub

    Private Sub DownloadFileAsync()
        ServicePointManager.Expect100Continue = True
        ' These settings are process-wide and force TLS 1.2 for every later request.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' One timer is created and reused across retries; each attempt restarts it.
        If tmrDownload Is Nothing Then MakeTimer(tmrDownload, TIMEOUT, AddressOf TimedOut)
        tmrDownload.Start()
        ' Each attempt uses a new WebClient with its own handlers.
        wc = New System.Net.WebClient
        AddHandler wc.DownloadFileCompleted, AddressOf DownloadComplete
        AddHandler wc.DownloadProgressChanged, AddressOf DownloadProgress
        ' Bypasses caches so that a changed control file is always fetched fresh.
        wc.CachePolicy = New Net.Cache.RequestCachePolicy(Net.Cache.RequestCacheLevel.NoCacheNoStore)
        wc.DownloadFileAsync(New System.Uri(sURL), sPath_Save)
    End Sub
End Module
