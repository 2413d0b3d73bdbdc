Option Explicit On
Option Strict On

Imports System.IO
Imports System.Environment
Imports VB = Microsoft.VisualBasic

''' <summary>
''' Assemble data for printing from a List Of Text to output files
''' (use listviews only when not using lists of text).
''' </summary>
''' <remarks></remarks>

Public Class DumpToFile

#Region "Data For the Dump Information"

    ''' <summary>
    ''' All state is Shared, so Add can continue the output started by an Open call, using the same
    ''' separator, Notepad choice and accumulated lines.
    ''' </summary>
    Shared frmDump_ListView As DumpToFile = Nothing
    Shared bReturn As Boolean = False
    Shared sSeparator As String = ""
    Shared bNotepad As Boolean = False
    Shared listDump As New List(Of String)
    Friend WithEvents Printer As New System.Drawing.Printing.PrintDocument
    Friend WithEvents PrinterSettings As New System.Drawing.Printing.PrinterSettings
#End Region

#Region "Dump/Print Listview"
    'Column widths
    Shared nWidth() As Integer = {}
    Shared listPrint As New List(Of String)
#End Region

    ''' <summary>
    ''' If lv_ is Nothing, no dialog is shown and the value already in bReturn is returned.
    ''' </summary>
    Friend Function Open(ByRef lv_ As ListView, sFileName_ As String, sTitlebar_ As String, _
            sTitle_ As String, bLandscape_ As Boolean, bEnd_ As Boolean) As Boolean

        If lv_ IsNot Nothing Then

            sTitleBar = sTitlebar_
            sTitle = sTitle_
            lv = lv_
            list = Nothing
            bEnd = bEnd_
            sFileName = sFileName_

            If frmDump_ListView Is Nothing Then frmDump_ListView = New DumpToFile

            frmDump_ListView.ShowDialog()

        End If

        ' Cleared so that the next Open creates a fresh form.
        frmDump_ListView = Nothing
        Return bReturn

    End Function
    Friend Function Open(ByRef list_ As List(Of String), sFileName_ As String, sTitlebar_ As String, _
            sTitle_ As String, bLandscape_ As Boolean, bEnd_ As Boolean) As Boolean

        If list_ IsNot Nothing Then

            sTitleBar = sTitlebar_
            sTitle = sTitle_
            list = list_
            lv = Nothing
            bEnd = bEnd_
            sFileName = sFileName_

            If frmDump_ListView Is Nothing Then frmDump_ListView = New DumpToFile

            frmDump_ListView.ShowDialog()

        End If

        frmDump_ListView = Nothing
        Return bReturn

    End Function
    ''' <summary>
    ''' listDump is cleared here, once per dialog. Lines added later by Add accumulate after the
    ''' title bar.
    ''' </summary>
    Private Sub Dump_ListView_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = "AFLT - List/Listview Print/Save to File"
        tbFileName.Text = sFileName

        'rbSep_Padded.Checked is changing the sSeparator variable through its CheckedChanged event
        rbSep_Padded.Checked = True
        listDump.Clear()
        If sTitleBar <> "" Then listDump.Add(sTitleBar)

    End Sub
    Private Sub Me_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' This value is overwritten when NextDoc or Append runs after Close.
        bReturn = Not e.Cancel
    End Sub
    Private Sub EnableControls()
        btnSave.Enabled = Not (tbFileName.Text = "")
        gbSeparator.Enabled = lv IsNot Nothing
    End Sub
    Private Sub tbFileName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbFileName.TextChanged
        sFileName = tbFileName.Text
    End Sub
    Private Sub rbSep_Padded_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbSep_Padded.CheckedChanged
        ' Choosing space padding also ticks Notepad, since that output only lines up in a
        ' fixed-pitch view.
        chkNotepad.Checked = rbSep_Padded.Checked
        sSeparator = " "
    End Sub
    Private Sub rbSep_Comma_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbSep_Comma.CheckedChanged
        sSeparator = ","
    End Sub
    Private Sub rbSep_Tab_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbSep_Tab.CheckedChanged
        sSeparator = vbTab
    End Sub
    Private Sub chkNotepad_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkNotepad.CheckedChanged
        bNotepad = chkNotepad.Checked
    End Sub
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click, btnPrint.Click

        ' Close is called first, so the dialog is gone before the print or save work starts.
        Me.Close()
        My.Forms.ProgressBar.NewProgressBar_1(1, "Preparing Data", "Dump_ListView_Load", ProgressBarStyle.Marquee, True)

        'From which button was a command to begin created?
        bPrint = (sender Is btnPrint)

        If bPrint Then
            NextDoc()
        Else
            Append()
        End If

    End Sub
    ''' <summary>
    ''' Adds another list view to the current output without showing the dialog. The file is written
    ''' only when bEnd_ is True.
    ''' </summary>
    Friend Function Add(lv_ As ListView, sTitleBar_ As String, sTitle_ As String, bEnd_ As Boolean) As Boolean

        lv = lv_
        list = Nothing
        sTitleBar = sTitleBar_
        sTitle = sTitle_
        bEnd = bEnd_

        If bPrint Then
            NextDoc()
        Else
            Append()
        End If

        Return bReturn

    End Function

    '----------------------------------------------------------------------------------
    '       For Printing
    '----------------------------------------------------------------------------------
#Region "Dump/Print Listview"
    Shared font_PrintPage_Item As Font
    Shared font_PrintPage_Header As Font
    Shared font_PrintPage_Title As Font
    Shared lv As ListView
    Shared list As List(Of String)
    Shared nPage_PrintPage As Integer
    Shared i_PrintPage As Integer
    Shared sFileName As String
    Shared sTitleBar As String
    Shared sTitle As String
    Shared sHeader As String
    Shared bPrint As Boolean 'True = Print; False = Save to file (dump to file)
    Shared bEnd As Boolean
    Shared iStart As Integer
    Shared iGroup As Integer
    Shared bDone As Boolean

    Friend Function NextDoc() As Boolean

        Dim sText As String
        Dim w As Integer
        Dim nTotalWidth As Integer
        font_PrintPage_Item = New Font("Arial", 9, FontStyle.Regular)
        font_PrintPage_Header = New Font("Arial", 9, FontStyle.Underline)
        font_PrintPage_Title = New Font("Arial", 10, FontStyle.Bold)
        bReturn = True

        'Set column widths, measured as on the printed page: 1/100 inch (a page of 100 dpi)
        Dim bmMeasure As New Bitmap(1, 1)
        bmMeasure.SetResolution(100, 100)
        Dim m As Graphics = Graphics.FromImage(bmMeasure)
        With m

            'Set the column widths
            If lv IsNot Nothing Then

                'Initialize column width array
                ReDim nWidth(0 To lv.Columns.Count - 1)

                'Minimum width of each column = width of its heading
                For j As Integer = 0 To lv.Columns.Count - 1
                    ' A column is never narrower than 20, even with an empty heading.
                    nWidth(j) = CInt(.MeasureString(lv.Columns(j).Text, font_PrintPage_Header).Width)
                    'No user defined width should be less than 20
                    If nWidth(j) < 20 Then nWidth(j) = 20
                Next

                'Minimum width of each column = width of the members (text strings) of it
                For i As Integer = 0 To lv.Items.Count - 1
                    For j As Integer = 0 To lv.Columns.Count - 1
                        ' Items with fewer subitems than columns simply leave the missing columns
                        ' unmeasured.
                        If j < lv.Items(i).SubItems.Count Then _
                            nWidth(j) = Math.Max( _
                                       CInt(.MeasureString(lv.Items(i).SubItems(j).Text, font_PrintPage_Item).Width), _
                                       nWidth(j))
                    Next
                Next

                'Total width = all columns, or the widest group heading
                nTotalWidth = nWidth(0)
                ' Each column after the first adds a 15-unit gap, the same gap used when drawing
                ' the column headers. For example, widths 50, 80 and 30 give 50 + 95 + 45 = 190.
                For j As Integer = 1 To lv.Columns.Count - 1
                    nTotalWidth += nWidth(j) + 15
                Next
                ' A group heading wider than all the columns widens the layout, so its title
                ' centers over the heading.
                For i As Integer = 0 To lv.Groups.Count - 1
                    nTotalWidth = Math.Max(CInt(.MeasureString(lv.Groups(i).ToString, font_PrintPage_Item).Width), nTotalWidth)
                Next

            Else

                'Minimum width of each column = width of the members (text strings) of it
                If list IsNot Nothing Then

                    'This is what might be a paragraph wrapped to multiple lines. In
                    'prior versions, each array element was a single (short) line of text
                    '...so this was not needed. For quick access, whenever a line of text
                    'starts with "\r\n", insert a "" list element and remove the
                    '"\r\n" from the start of that string.
                    For j As Integer = list.Count - 1 To 0 Step -1
                        ' The loop runs backwards so that inserting an element does not shift
                        ' lines not yet visited. A line such as CrLf & "Text" becomes "" followed
                        ' by "Text". A line that is only CrLf (length 2) is left as it is.
                        If list(j).StartsWith(vbCrLf) And list(j).Length > 2 Then
                            list.Insert(j, "")
                            list(j + 1) = list(j + 1).Substring(2)
                        End If
                    Next


                    nTotalWidth = 0 'To get a real width
                    For j As Integer = 0 To list.Count - 2
                        nTotalWidth = Math.Max(CInt(.MeasureString(list(j).ToString, font_PrintPage_Title).Width), nTotalWidth)
                    Next
                Else
                    bReturn = False
                    Return False
                End If
            End If

            If sTitleBar <> "" Then
                ' Centering pads the title with two-space units until the padding is about half
                ' the spare width. For example, a total of 400 and a title of 200 give w = 100.
                ' The "*" stands in for the first visible character.
                w = (nTotalWidth - CInt(.MeasureString(sTitleBar, font_PrintPage_Title).Width)) \ 2
                sText = ""
                If w > 0 Then
                    Do While .MeasureString("  " & sText & "*", font_PrintPage_Title).Width < w
                        sText += "  "
                    Loop
                End If
                ' The padding is stored in the shared title, which PrintPage then draws on every
                ' page.
                sTitleBar = sText & sTitleBar
            End If

            If sTitle <> "" Then
                w = (nTotalWidth - CInt(.MeasureString(sTitle, font_PrintPage_Title).Width)) \ 2
                sText = ""
                If w > 0 Then
                    Do While .MeasureString("  " & sText & "*", font_PrintPage_Title).Width < w
                        sText += "  "
                    Loop
                End If
                sTitle = sText & sTitle
            End If

            ' PaperSize.Width is in hundredths of an inch. On a page 850 wide, anything wider than
            ' 750 prints in landscape.
            Printer.DefaultPageSettings.Landscape = (nTotalWidth > Printer.DefaultPageSettings.PaperSize.Width - 100)
            ' Page 1 is the signal for PrintPage to reset its row and group cursors.
            nPage_PrintPage = 1

            'Start printing
            Me.Printer.Print()

            Return bReturn

        End With

    End Function
    ''' <summary>
    ''' Runs once per page. The position reached is carried between pages in the shared iStart,
    ''' iGroup and i_PrintPage.
    ''' </summary>
    Private Sub Printer_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles Printer.PrintPage

        Dim nX_PrintPage As Integer = 25
        Dim nB_PrintPage As Integer = 25
        Dim nJ As Integer = 0
        Dim nRowHeight_PrintPage As Integer
        Dim yPos As Integer
        Dim xPos As Integer
        Dim iItem As Integer

        'First page;
        If nPage_PrintPage = 1 Then
            i_PrintPage = 0
            If lv IsNot Nothing Then
                iStart = 0
                iGroup = -1
            End If
        End If

        ' One extra unit per row keeps descenders from touching the next line.
        nRowHeight_PrintPage = CInt(font_PrintPage_Item.GetHeight(e.Graphics) + 1)
        yPos = nX_PrintPage : bDone = False
        If sTitleBar <> "" Then
            Dim s As String = sTitleBar
            ' Continuation pages repeat the title bar with " con't" added.
            If nPage_PrintPage > 1 Then s += " con't"
            e.Graphics.DrawString(s, font_PrintPage_Title, Brushes.Black, nB_PrintPage, yPos)
            yPos += nRowHeight_PrintPage * 3 \ 2
        End If

        If sTitle <> "" Then
            e.Graphics.DrawString(sTitle, font_PrintPage_Title, Brushes.Black, nB_PrintPage, yPos)
            yPos += nRowHeight_PrintPage * 3 \ 2
        End If

        If lv IsNot Nothing Then
            ' Print the column headers.
            xPos = nB_PrintPage
            For i As Integer = 0 To lv.Columns.Count - 1
                e.Graphics.DrawString(lv.Columns(i).Text, font_PrintPage_Header, _
                    Brushes.Black, xPos, yPos)
                xPos += nWidth(i) + 15
            Next
            yPos += nRowHeight_PrintPage * 3 \ 2

            'Now the items
            xPos = nB_PrintPage
            If lv.Groups.Count > 0 Then
                'With listviews in groups, repeat heading for each group
                If iGroup < 0 Then iGroup = 0
                For i As Integer = iGroup To lv.Groups.Count - 1
                    If iStart = 0 Then
                        If yPos + nRowHeight_PrintPage * 3 + nX_PrintPage > e.PageBounds.Height - 25 Then
                            nPage_PrintPage += 1 : e.HasMorePages = True : Exit Sub
                        Else
                            e.Graphics.DrawString(lv.Groups(i).ToString, font_PrintPage_Item, _
                                              Brushes.Black, xPos, yPos)
                            yPos += nRowHeight_PrintPage * 2
                        End If
                    End If
                    For iItem = iStart To lv.Items.Count - 1
                        ' Every item is scanned for each group, and only those belonging to the
                        ' current group are drawn.
                        If lv.Items(iItem).Group Is lv.Groups(iGroup) Then
                            'In this group
                            For j As Integer = 0 To lv.Columns.Count - 1
                                If j < lv.Items(iItem).SubItems.Count Then
                                    e.Graphics.DrawString(lv.Items(iItem).SubItems(j).Text, font_PrintPage_Item, _
                                    Brushes.Black, xPos, yPos)
                                    xPos += nWidth(j) + 15
                                End If
                            Next
                            i_PrintPage += 1
                            yPos += nRowHeight_PrintPage
                            xPos = nB_PrintPage
                            ' Stop when the next row would not fit above the bottom margin.
                            ' Printing resumes from iStart on the next page.
                            If yPos + nRowHeight_PrintPage + nX_PrintPage > e.PageBounds.Height - 25 Then iStart = iItem + 1 : nPage_PrintPage += 1 : e.HasMorePages = True : Exit Sub
                        End If
                    Next
                    iStart = iItem + 1
                    If iStart >= lv.Items.Count Then
                        iGroup += 1
                        iStart = 0
                        yPos += nRowHeight_PrintPage
                    End If
                Next
                bDone = True

            Else
                For iItem = iStart To lv.Items.Count - 1
                    For j As Integer = 0 To lv.Columns.Count - 1
                        If j < lv.Items(iItem).SubItems.Count Then
                            e.Graphics.DrawString(lv.Items(iItem).SubItems(j).Text, font_PrintPage_Item, _
                            Brushes.Black, xPos, yPos)
                            xPos += nWidth(j) + 15
                        End If
                    Next
                    i_PrintPage += 1
                    yPos += nRowHeight_PrintPage
                    xPos = nB_PrintPage
                    If yPos + nRowHeight_PrintPage + nX_PrintPage > e.PageBounds.Height - 25 Then Exit For
                Next
                iStart = iItem + 1
                bDone = iStart >= lv.Items.Count
            End If

        Else
            ' Rows per page come from the page height less 100 and the titles above them, in rows as
            ' drawn. For example, 1100 high with 16-unit rows and no title gives 975 / 16, rounded to 61.
            Do While i_PrintPage <= list.Count - 1 And nJ < CInt((e.PageBounds.Height - 100 - yPos) / nRowHeight_PrintPage)
                e.Graphics.DrawString(list(i_PrintPage).ToString, font_PrintPage_Item, _
                        Brushes.Black, nB_PrintPage, yPos + nJ * nRowHeight_PrintPage)
                nJ += 1
                i_PrintPage += 1
            Loop
            bDone = i_PrintPage >= list.Count
        End If

        nPage_PrintPage += 1
        ' The progress bar opened by the button click is closed only after the last page.
        If bDone Then My.Forms.ProgressBar.CloseProgressBar_1()
        e.HasMorePages = Not bDone

    End Sub
#End Region

    '-------------------------------------------------------------------------------------------------
    '       For Save to File (Dump to File)
    '-------------------------------------------------------------------------------------------------
    Private Function Append() As Boolean

        Dim nCount As Integer
        ' This local array hides the shared nWidth used for printing.
        Dim nWidth() As Integer = {}
        Dim sHeader As String
        Dim sLine As String
        Dim sFileName_ As String
        Dim p As New Process
        If lv IsNot Nothing Then
            ' A fixed-pitch font makes the measured pixel widths map onto whole spaces in the text
            ' file.
            Dim fontItem As New Font("Lucida Console", 9, FontStyle.Regular)

            'For a listview, although this assumes they want no more than up to 10 spaces btween columns
            ReDim nWidth(0 To lv.Columns.Count - 1)

            'First, get the smallest columns; ie not less than the text in the column heading
            For I As Integer = 0 To lv.Columns.Count - 1
                nWidth(I) = TextRenderer.MeasureText(lv.Columns(I).Text, fontItem, New System.Drawing.Size(0, 0), TextFormatFlags.ExpandTabs).Width
            Next

            'Next, get the smallest columns; ie not less than the longest column entry (for each row)
            For i As Integer = 0 To lv.Items.Count - 1
                With lv.Items(i)
                    ' Each item must have no more subitems than the list view has columns, or
                    ' nWidth(j) is out of range.
                    For j As Integer = 0 To .SubItems.Count - 1
                        nWidth(j) = Math.Max(TextRenderer.MeasureText(.SubItems(j).Text, fontItem, New Size(0, 0), _
                            TextFormatFlags.ExpandTabs).Width, nWidth(j))
                    Next
                End With
            Next

            'First, prepare a centered header/footer centered on the entire set of columns
            If Not sTitle = "" Then
                sHeader = sTitle
            Else
                ' Without a title, the header shows where the file is saved.
                sHeader = "File: AIFP\Work\" & sFileName
            End If

            'Get overall (total) width for that set of fixed width columns
            nCount = 0
            For i As Integer = 0 To lv.Columns.Count - 1
                nCount += nWidth(i)
            Next

            'Use the entire set width to center this on all columns
            nCount = (nCount - TextRenderer.MeasureText(sHeader, fontItem).Width) \ 2
            If nCount < 0 Then nCount = 0

            'Pad with spaces as needed in front of this header line (measured up to a "|", so that the
            'trailing spaces count where a renderer leaves them out, as PadToColumnWidth_Print does)
            sLine = ""
            Do While TextRenderer.MeasureText(sLine & "    |", fontItem).Width < nCount
                sLine &= "    "
            Loop
            If sHeader <> "" Then listDump.Add(vbCrLf & sLine & sHeader & vbCrLf)

            'Dump heading
            sHeader = ""
            For i As Integer = 0 To lv.Columns.Count - 1
                ' Each column gets 10 extra pixels of width as the gap before the next column.
                sHeader &= PadToColumnWidth_Dump(lv.Columns(i).Text, fontItem, nWidth(i) + 10)
            Next
            listDump.Add(sHeader) : listDump.Add("")

            If lv.Groups.Count > 0 Then
                'Dump data (possibly by group)
                For Each ListViewGroup As Object In lv.Groups
                    ' The CrLf puts a blank line under each group heading.
                    listDump.Add(ListViewGroup.ToString & Chr(13) & Chr(10))
                    For nItems As Integer = 0 To lv.Items.Count - 1
                        'Dump data (possibly by group)
                        If lv.Items(nItems).Group Is ListViewGroup Then
                            'In this group
                            sHeader = ""
                            For nSub As Integer = 0 To lv.Items(nItems).SubItems.Count - 1
                                If nSub < lv.Items(nItems).SubItems.Count Then sHeader &= _
                                        PadToColumnWidth_Dump(lv.Items(nItems).SubItems(nSub).Text, fontItem, nWidth(nSub) + 10)
                            Next
                            listDump.Add(sHeader)
                        End If
                    Next
                    listDump.Add("")
                Next

            Else
                'Dump data (not grouped)
                For nItems As Integer = 0 To lv.Items.Count - 1
                    sHeader = ""
                    For nSub As Integer = 0 To lv.Items(nItems).SubItems.Count - 1
                        If nSub < lv.Items(nItems).SubItems.Count Then sHeader &= _
                                PadToColumnWidth_Dump(lv.Items(nItems).SubItems(nSub).Text, fontItem, nWidth(nSub) + 10)
                    Next
                    listDump.Add(sHeader)
                Next
            End If

        Else
            'List data
            If list Is Nothing Then
                bReturn = False
                Return False
            End If
        End If

        'Dump it
        If bEnd Then
            ' The file is placed in the Work folder beside the executable, and .txt is added when
            ' missing.
            sFileName_ = Application.StartupPath & "\Work\" & sFileName
            If Not sFileName_.EndsWith(".txt", StringComparison.OrdinalIgnoreCase) Then sFileName_ += ".txt"
            If lv IsNot Nothing Then
                ' In list mode the caller's list is written as it is, so the title bar put into
                ' listDump is not included.
                bReturn = Files_Text.WriteTextFile_List(sFileName_, listDump, 0)
            Else
                bReturn = Files_Text.WriteTextFile_List(sFileName_, list, 0)
            End If

            'Turn off progress bar
            My.Forms.ProgressBar.CloseProgressBar_1()
            ' Lets the progress bar close and repaint before the file is opened.
            Application.DoEvents()


            ' Starting the file by name opens it with whatever program the system associates with
            ' it. Mono does not hand a file that is no program on to xdg-open, so it is called there.
            If bReturn And bNotepad And bEnd Then
                Try
                    p.EnableRaisingEvents = True
                    If Type.GetType("Mono.Runtime") Is Nothing Then p.StartInfo.FileName = sFileName_ Else p.StartInfo.FileName = "xdg-open" : p.StartInfo.Arguments = """" & sFileName_.Replace("\", "/") & """"
                    p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    p.Start()
                    p.WaitForInputIdle()
                Catch ex As Exception
                    Files_General_IO.ExMessage("Unable to dump list to Notepad", "", ex.Message, True)
                    bReturn = False
                End Try
            End If
        Else
            ' Intermediate calls only accumulate lines and report success.
            bReturn = True
        End If

        Return bReturn

    End Function
    Private Function PadToColumnWidth_Dump( _
            sText As String, _
            ByRef font As Font, _
            nWidth As Integer) As String

        'Notes:
        '   This lines the columns vertically (not just the cells)
        '   Spaces will be adjusted to font size
        If sSeparator = " " Then
            ' Spaces are added while one more (measured up to a "|") still keeps the text narrower than
            ' nWidth, then two fixed spaces follow.
            Do While TextRenderer.MeasureText(sText & " |", font, New Size(0, 0), TextFormatFlags.ExpandTabs).Width < nWidth
                sText += " "
            Loop
            Return sText & "  "
        Else
            Return sText & sSeparator
        End If

    End Function
    Private Function PadToColumnWidth_Print(ByRef g As Graphics, _
            sText As String, _
            ByRef font As Font, _
            nWidth As Integer) As String

        Do While g.MeasureString(sText & " |", font).Width < nWidth
            sText += " "
        Loop
        Return sText & "   " 'Increased prior assumed column separator

    End Function

End Class
