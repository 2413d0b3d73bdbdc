''' <summary>
''' Shows a text report in its own window and can print it. ShowReport stores the title bar, heading
''' and body in shared fields, strips line breaks from the end of the heading and the start of the
''' body, then starts a 10 ms timer whose Tick handler, OpenReport, builds the form from those
''' fields and shows it. On load the window widens to fit the heading and print button, and
''' ResizeReport lays out the controls on every resize. Printing splits the body into lines, and
''' PrintDocument1 draws them page by page, keeping its place in instance fields between PrintPage
''' calls.
''' </summary>
Public Class Report
    'Initialize Varibles
    Private Shared frmReport As Report = Nothing
    Private Shared sTitle_Bar As String = ""
    Private Shared sTitle_Report As String = ""
    Private Shared sReport As String = ""

    Public Shared Sub ShowReport(ByRef sMsg As String, ByRef sTitle As String, ByRef sTitleBar As String)
        sTitle_Bar = sTitleBar
        sTitle_Report = sTitle
        'Trim extra blank lines from Title
        While sTitle_Report.EndsWith(vbNewLine)
            ' Each pass removes two characters, the length of vbNewLine, so "Title" followed by
            ' two line breaks ends as "Title".
            sTitle_Report = sTitle_Report.Substring(0, sTitle_Report.Length - 2)
        End While
        sReport = sMsg
        'Trim extra blank lines from report
        While sReport.StartsWith(vbNewLine)
            sReport = sReport.Substring(2)
        End While
        'open report in a delayed manner; a report still waiting is replaced by this one
        If tmrReport IsNot Nothing Then tmrReport.Dispose()
        tmrReport = New Timer
        AddHandler tmrReport.Tick, AddressOf OpenReport
        tmrReport.Interval = 10
        tmrReport.Start()
    End Sub


    Private Shared tmrReport As Timer
    Private Shared Sub OpenReport(ByVal sender As Object, ByVal e As EventArgs)
        ' Stopping and disposing first makes the timer fire just once; the form then reads
        ' whatever the shared fields hold at that moment.
        tmrReport.Stop()
        tmrReport.Dispose()

        ' Every tick builds a new form, and frmReport keeps only the newest one.
        frmReport = New Report
        frmReport.Text = sTitle_Bar
        frmReport.lblReport.Text = sTitle_Report
        frmReport.tbReport.Text = sReport
        frmReport.Show()
        frmReport.lblReport.Focus()
        Beep()
    End Sub

    Private Sub Report_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Expand Window Size to content
        Me.ClientSize = New Size(Math.Max((lblReport.Width + btnPrint.Width + 10) + (tbReport.Location.X * 2), tbReport.Width), Me.ClientSize.Height)
        'Place Control objects
        ResizeReport(Nothing, Nothing)
    End Sub

    Private Sub ResizeReport(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim sz As Size
        'Resize Control objects
        sz = Me.ClientSize
        sz.Width -= (tbReport.Location.X + tbReport.Location.X)
        ' Centres the heading in the width left over after the button and its 10 px gap.
        lblReport.Location = New Point(tbReport.Location.X + (sz.Width - lblReport.Size.Width - btnPrint.Width - 10) \ 2, lblReport.Location.Y)
        ' Leaves a 12 px margin below the text box.
        sz.Height -= (tbReport.Location.Y + 12)
        tbReport.Size = sz
        ' Right-aligns the button with the text box and centres it vertically in the band above
        ' the box.
        btnPrint.Location = New Point(tbReport.Location.X + tbReport.Width - btnPrint.Width, (tbReport.Location.Y - btnPrint.Height) \ 2)
    End Sub

    Private Sub Report_Closed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

#Region "Print Section"

    Private font_PrintPage As Font
    Private font_PrintPage_Title As Font
    Private i_PrintPage As Integer
    Private nPage_PrintPage As Integer
    Private lines_PrintPage() As String

    Private Sub PrintDocument1_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim y_Top As Integer
        Dim x_Left As Integer
        Dim nLine_Height As Integer
        Dim nPageLines As Integer
        Dim nLine As Integer
        y_Top = 40
        x_Left = 50
        nLine_Height = font_PrintPage.GetHeight(e.Graphics)
        ' Converting the result to Integer rounds it; for example, a page 1080 units high with
        ' 20-unit lines holds (1080-80)/20 = 50 lines.
        nPageLines = (e.PageBounds.Height - 80) / nLine_Height
        nLine = 2
        ' Calculate y-coordinate. 
        With e
            'Print page Title
            If nPage_PrintPage = 1 Then
                .Graphics.DrawString(Me.Text, font_PrintPage_Title, _
                    System.Drawing.Brushes.Black, x_Left + 25, y_Top)
                If Not (lblReport.Text = "") Then
                    .Graphics.DrawString(lblReport.Text, Me.Font, _
                        System.Drawing.Brushes.Black, x_Left, y_Top + nLine * nLine_Height)
                    nLine += 2
                End If
            Else
                .Graphics.DrawString(Me.Text & " (con't)", font_PrintPage_Title, _
                    System.Drawing.Brushes.Black, x_Left + 25, y_Top)
            End If
            ' i_PrintPage is not reset here, so the next page resumes at the first line this page
            ' did not print.
            While i_PrintPage <= lines_PrintPage.GetUpperBound(0) And nLine < nPageLines
                .Graphics.DrawString(lines_PrintPage(i_PrintPage), Me.Font, _
                    System.Drawing.Brushes.Black, x_Left, y_Top + nLine * nLine_Height)
                nLine += 1
                i_PrintPage += 1
            End While
            nPage_PrintPage += 1
            ' When lines remain, PrintDocument1 raises PrintPage again, and the page counter, now
            ' above 1, gives the continued title.
            .HasMorePages = i_PrintPage <= lines_PrintPage.GetUpperBound(0)
        End With
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        ' Resetting both counters makes every print start at the first line with the page-1 title.
        i_PrintPage = 0
        nPage_PrintPage = 1
        ' Break the string at the carriage returns.
        lines_PrintPage = Split(tbReport.Text, vbNewLine)
        ' Create the font. 
        font_PrintPage = New Font("Arial", 9, FontStyle.Regular)
        font_PrintPage_Title = New Font("Arial", 10, FontStyle.Bold)
        PrintDocument1.Print()
        ' Dispose of the font object.
        font_PrintPage.Dispose()
        font_PrintPage_Title.Dispose()
    End Sub


#End Region
End Class
