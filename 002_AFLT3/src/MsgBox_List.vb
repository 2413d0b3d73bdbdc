' Shows a list of text lines in a resizable dialog with up to three configurable buttons and a
' print/save button, and returns the pressed button as a MsgBoxResult. Every Open overload funnels
' into the eight-argument Open, which copies its arguments into shared fields and then creates a
' new form. The form's Load handler reads those fields, fills the list box and lays out the
' controls through ConfigureDialog, which Resize calls again. Closing writes the window rectangle
' and selected indices back to shared state, so the next opening reuses the position and a
' caller-supplied index list receives the selection. Only modal openings wait for a button press.
Option Explicit On
Imports System.Drawing.Printing
Public Class MsgBox_List
    ''' <summary>
    ''' Form most recently created by Open; replaced on each call and disposed only after a modal
    ''' showing.
    ''' </summary>
    Private Shared frmMsgBox_List As MsgBox_List = Nothing
    ''' <summary>
    ''' Value handed back by Open: set to Ok when opening and overwritten only by btn_Click.
    ''' </summary>
    Private Shared mbResult As MsgBoxResult = MsgBoxResult.Cancel
    ''' <summary>
    ''' A MsgBoxStyle value, or 256 for the OK / Delete Selected pair; it sets captions in Load and
    ''' results in btn_Click.
    ''' </summary>
    Private Shared mbStyle As Integer = -1
    Private Shared list As New List(Of String)
    ''' <summary>
    ''' Receives the selected indices on closing; becomes the caller's own list when one is passed
    ''' to Open, so Form_Closing fills it.
    ''' </summary>
    Private Shared listSelectedIndices As New List(Of Integer)
    ''' <summary>
    ''' Kept between openings: written on closing and reapplied on load when still in view; starts
    ''' as an empty rectangle.
    ''' </summary>
    Friend Shared rectForm As New Rectangle
    Shared sTitleBar, sTitle, sQuestion As String
    Shared bMultiselect As Boolean

    Public Sub New()
        InitializeComponent()
        AddHandler Me.FormClosing, AddressOf Form_Closing
    End Sub

    'Used to split the string.    
    Friend Sub MultiLineMsg(ByRef msg As String, ByVal titlebar As String, ByVal title As String)
        ' A list of its own, since the shared one may still be a caller's list from an earlier Open.
        list = New List(Of String)
        Dim strSub As String
        ' Each vbCrLf-separated piece becomes its own entry, so "a" & vbCrLf & "b" gives two
        ' entries.
        Dim aStr() As String = Split(msg, vbCrLf)
        For Each strSub In aStr
            list.Add(strSub)
        Next
        ' Shown non-modally, so the call returns without waiting for a button.
        Open(list, titlebar, title, "", MsgBoxStyle.OkOnly, False, Nothing, False)
    End Sub
    'Used to split the string.    
    Friend Function MultiLineMsg(ByRef msg As String, ByVal titlebar As String, ByVal title As String, ByVal question As String, ByVal mbs As Integer) As MsgBoxResult
        list = New List(Of String)
        Dim strSub As String
        Dim aStr() As String = Split(msg, vbCrLf)
        For Each strSub In aStr
            list.Add(strSub)
        Next
        ' bModal is False here as well, so Open returns right after Show with the Ok it set at its
        ' start, whatever mbs asks for.
        Return Open(list, titlebar, title, question, mbs, False, Nothing, False)
    End Function

    Friend Function Open(ByRef list_ As List(Of Integer), ByVal titlebar As String, ByVal title As String) As MsgBoxResult
        Dim list1 As New List(Of String)
        list1.Clear()
        ' Numbers are shown as their ToString text, in a modal OK-only dialog.
        For i As Integer = 0 To list_.Count - 1
            list1.Add(list_(i).ToString)
        Next
        Return Open(list1, titlebar, title, "", MsgBoxStyle.OkOnly, True, Nothing, False)
    End Function
    Friend Function Open(ByRef list_ As List(Of String), ByVal titlebar As String, ByVal title As String, ByVal bModal As Boolean) As MsgBoxResult
        Return Open(list_, titlebar, title, "", MsgBoxStyle.OkOnly, bModal, Nothing, False)
    End Function
    Friend Function Open(ByRef list_ As List(Of String), ByVal titlebar As String, ByVal title As String) As MsgBoxResult
        Return Open(list_, titlebar, title, "", MsgBoxStyle.OkOnly, True, Nothing, False)
    End Function
    Friend Function Open(ByRef list_ As List(Of String), ByVal titlebar As String, ByVal title As String, ByVal mbs As MsgBoxStyle) As MsgBoxResult
        Return Open(list_, titlebar, title, "", mbs, True, Nothing, False)
    End Function
    Friend Function Open(ByRef list_ As List(Of String), ByVal titlebar As String, ByVal title As String, ByVal mbs As MsgBoxStyle, ByVal bMultiSelect As Boolean) As MsgBoxResult
        Return Open(list_, titlebar, title, "", mbs, True, Nothing, bMultiSelect)
    End Function
    ''' <summary>
    ''' The caller's index list is passed on so it receives the selection when the dialog closes.
    ''' </summary>
    Friend Function Open(ByRef list_ As List(Of String), ByVal titlebar As String, ByVal title As String, ByRef listSelectedIndices As List(Of Integer), ByVal bMultiSelect As Boolean) As MsgBoxResult
        Return Open(list_, titlebar, title, "", MsgBoxStyle.OkOnly, True, listSelectedIndices, bMultiSelect)
    End Function
    Friend Function Open_NonModal(ByRef list_ As List(Of String), ByVal titlebar As String, ByVal title As String) As MsgBoxResult

        Return Open(list_, titlebar, title, "", MsgBoxStyle.OkOnly, False, Nothing, False)
    End Function
    Friend Function Open(ByRef list_ As List(Of String), ByVal titlebar As String, ByVal title As String,
                       ByVal question As String, ByVal mbs As Integer, ByVal bModal As Boolean, ByRef listSelectedIndices_ As List(Of Integer), ByVal bMultiSelect_ As Boolean) As MsgBoxResult
        ' Before a new dialog is built, MessageBox_NonModal.CloseMsgBox is called and DoEvents
        ' lets pending window messages run.
        MessageBox_NonModal.CloseMsgBox()
        Application.DoEvents()
        mbResult = MsgBoxResult.Ok
        ' An empty list shows nothing and returns Ok.
        If list_.Count > 0 Then
            sTitleBar = titlebar
            sTitle = title
            ' The caller's list itself is kept, not a copy, so Load's removal of leading blank
            ' entries changes it too.
            list = list_
            mbStyle = mbs
            sQuestion = question
            bMultiselect = bMultiSelect_
            If listSelectedIndices_ IsNot Nothing Then
                ' Without one, the shared list from an earlier opening is filled instead.
                listSelectedIndices = listSelectedIndices_
            End If
            frmMsgBox_List = New MsgBox_List
            'Need Modal here in order for the code to wait
            If bModal Then
                ' ShowDialog blocks until Close, after which mbResult holds the pressed button's
                ' value; closing from the title bar leaves the Ok set above. A dialog is not
                ' disposed on closing, hence the Dispose.
                frmMsgBox_List.ShowDialog()
                frmMsgBox_List.Dispose()
            Else
                frmMsgBox_List.Show()
            End If
        End If

        Return mbResult
    End Function
    Private Sub MsgBox_List_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If sTitleBar <> "" Then
            Text = sTitleBar
        Else
            Text = "Airfield Lights Toolkit"
        End If
        lblTitle.Text = sTitle
        lblQuestion.Text = sQuestion
        If bMultiselect Then
            ' frmMsgBox_List is the form being loaded, since Open assigns it before showing.
            frmMsgBox_List.lbList.SelectionMode = SelectionMode.MultiExtended
        End If
        lbList.Items.Clear()
        'Remove Blank lines at the begining of the file.
        While list.Count > 0 AndAlso (list(0) = "" Or list(0).StartsWith(vbCrLf))
            If list(0) = "" Then
                list.RemoveAt(0)
            Else
                list(0) = list(0).Substring(2)
            End If
        End While

        For Each str As String In list

            ' Entries holding vbCrLf become one item per line: "a" & vbCrLf & vbCrLf & "b" gives
            ' "a", "" and "b", while a trailing vbCrLf adds no empty item because the loop stops
            ' once the rest is empty.
            Dim nPos As Integer = str.IndexOf(vbCrLf)
            If nPos >= 0 Then     'Handle Multiple Lines
                Do
                    If nPos < 0 Then
                        If str <> "" Then
                            lbList.Items.Add(str)
                        End If
                        Exit Do
                    End If
                    If nPos >= 0 Then
                        lbList.Items.Add(str.Substring(0, nPos))
                    End If
                    If str.Length > nPos Then    'Remove Newline character
                        str = str.Substring(nPos + 2)   '2 Charactors for Newline
                    Else
                        str = ""
                    End If
                    nPos = str.IndexOf(vbCrLf)
                Loop While str <> ""
            Else
                lbList.Items.Add(str)
            End If
        Next

        ' Captions are cleared first; how many buttons show then follows from how many captions
        ' the style filled, e.g. YesNo gives two.
        btn1.Text = ""
        btn2.Text = ""
        btn3.Text = ""
        If mbStyle = MsgBoxStyle.OkOnly Then
            btn1.Text = "OK"
        ElseIf mbStyle = MsgBoxStyle.OkCancel Then
            btn1.Text = "OK"
            btn2.Text = "Cancel"
        ElseIf mbStyle = MsgBoxStyle.YesNo Then
            btn1.Text = "Yes"
            btn2.Text = "No"
        ElseIf mbStyle = MsgBoxStyle.YesNoCancel Then
            btn1.Text = "Yes"
            btn2.Text = "No"
            btn3.Text = "Cancel"
        ElseIf mbStyle = 256 Then       'This makes ok and cancel buttons.
            btn1.Text = "OK"
            btn2.Text = "Delete Selected"
        End If
        btn1.Visible = False : btn2.Visible = False : btn3.Visible = False
        ' An unrecognised style leaves every caption empty, and only btn1 is shown, without text.
        If btn2.Text = "" Then
            btn1.Visible = True
        ElseIf btn3.Text = "" Then
            btn1.Visible = True
            btn2.Visible = True
        Else
            btn1.Visible = True
            btn2.Visible = True
            btn3.Visible = True
        End If
        Using gr As Graphics = CreateGraphics()
            ' Each visible button is as wide as its caption plus two font heights of padding.
            If btn1.Visible Then btn1.Width = CInt(gr.MeasureString(btn1.Text, btn1.Font).Width) + FontHeight * 2
            If btn2.Visible Then btn2.Width = CInt(gr.MeasureString(btn2.Text, btn2.Font).Width) + FontHeight * 2
            If btn3.Visible Then btn3.Width = CInt(gr.MeasureString(btn3.Text, btn3.Font).Width) + FontHeight * 2
        End Using
        ' Layout has to follow the width settings, since ConfigureDialog(False) uses the button
        ' widths for the dialog width.
        ConfigureDialog(False)
        'Location & Size will only be valid if rectForm valid. Set after the layout, whose resize
        'fits the list to the kept size.
        If Utilities.RectInView(rectForm) Then
            Location = rectForm.Location
            Size = rectForm.Size
        End If

    End Sub

    Private Sub Form_Closing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        rectForm = New Rectangle(Location, Size)
        ' Clearing first means a caller-supplied list holds only the final selection; indices
        ' count list-box items, which can outnumber entries when an entry was split on vbCrLf.
        listSelectedIndices.Clear()
        For Each i As Integer In lbList.SelectedIndices
            listSelectedIndices.Add(i)
        Next
    End Sub

    Private Sub ResizeDialog(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Setting ClientSize in ConfigureDialog(False) also raises this, so the resized layout
        ' runs inside the initial one.
        ConfigureDialog(True)
    End Sub
    ''' <summary>
    ''' Stacks title, list, question and buttons with one font height between rows and a
    ''' two-font-height side border; the first layout sizes the form from its contents, while after
    ''' a resize the list takes the space the client area leaves.
    ''' </summary>
    Private Sub ConfigureDialog(ByVal bDialogResized As Boolean)
        Dim nHeight As Integer = Me.FontHeight
        Dim nBorder As Integer = nHeight + nHeight
        Dim nHeight_Below As Integer 'height needed below the list
        'Figure out the sizing elemnts
        Dim nWidth As Integer

        If bDialogResized Then
            lbList.Width = ClientSize.Width - nBorder - nBorder
            nWidth = ClientSize.Width
        Else
            Using gr As Graphics = CreateGraphics()
                Dim nListBoxWidth As Integer = 0
                For i As Integer = 0 To list.Count - 1
                    ' Measured over the shared entries, not the split list-box items, so an entry
                    ' holding vbCrLf counts as one string.
                    nListBoxWidth = CInt(Math.Max(nListBoxWidth, gr.MeasureString(list(i), lbList.Font).Width))
                Next
                '
                Dim nButtonLineWidth As Integer = 0  'depends upon font used
                If btn1.Visible Then
                    nButtonLineWidth += btn1.Width
                End If
                If btn2.Visible Then
                    nButtonLineWidth += btn2.Width
                End If
                If btn3.Visible Then
                    nButtonLineWidth += btn3.Width
                End If
                'make the lb width wider than normal as the text is often longer than the items in the ListBox
                'But many not be longer than Screen
                nWidth = Math.Max(lblTitle.Width, Math.Max(lblQuestion.Width, Math.Max(btn1.Width + btn2.Width + btn3.Width + btnPrint_Save.Width + Me.FontHeight * 5, nListBoxWidth)))
                ' Widest of labels, button row and text, plus two borders each side, capped at
                ' half the working-area width; with FontHeight 13 and a 300-pixel need the list is
                ' 300 + 26 + 26 = 352 wide.
                lbList.Width = Math.Min(nWidth + nBorder + nBorder, Screen.GetWorkingArea(Me).Width \ 2)
                nWidth = nBorder + lbList.Width + nBorder
            End Using
        End If
        Dim nTop As Integer = nHeight
        If lblTitle.Text <> "" Then
            lblTitle.Location = New Point((ClientSize.Width - lblTitle.Width) \ 2, nTop)
            nTop += (lblTitle.Height + nHeight)
        End If

        lbList.Location = New Point(nBorder, nTop)

        ' Space under the list: bottom border, then the question row and button row when present.
        nHeight_Below = nHeight  'the bottom border; enough room for the buttons
        If lblQuestion.Text <> "" Then nHeight_Below += (lblQuestion.Height + nHeight)
        If btn1.Text <> "" Then nHeight_Below += (btn1.Height + nHeight)
        If bDialogResized Then
            ' The list keeps at least 10 pixels of height however small the form gets.
            lbList.Height = Math.Max(ClientSize.Height - lbList.Location.Y - nHeight_Below, 10)    'min
        Else
            ' Initial height fits at least five rows plus 40 pixels, capped at half the
            ' working-area height; 13-pixel rows and 3 items give 13 * 5 + 40 = 105.
            lbList.Height = Math.Min(Screen.GetWorkingArea(Me).Height \ 2, lbList.ItemHeight * Math.Max(5, lbList.Items.Count) + 5 + 35)    'max
            'Minimum Size will be < width of list box. But fit the biggest line in list or fit title
            Me.ClientSize = New Size(lbList.Width + nBorder + nBorder, lbList.Location.Y + lbList.Height + nHeight_Below)
        End If
        '
        nTop = lbList.Location.Y + lbList.Height + nHeight
        If lblQuestion.Text <> "" Then
            lblQuestion.Location = New Point(nBorder + (lbList.Width - lblQuestion.Width) \ 2, nTop)
            nTop += (lblQuestion.Height + nHeight)
        End If

        If btn1.Visible Then btn1.Location = New Point(nBorder, nTop)
        ' Buttons run left to right one font height apart, each placed after the previous one's
        ' location.
        If btn2.Visible Then btn2.Location = New Point(btn1.Location.X + btn1.Width + Me.FontHeight, nTop)
        If btn3.Visible Then btn3.Location = New Point(btn2.Location.X + btn2.Width + Me.FontHeight, nTop)
        ' btnPrint_Save is right-aligned on the same row as the other buttons.
        btnPrint_Save.Location = New Point(Me.ClientSize.Width - nBorder - btnPrint_Save.Width, nTop)

    End Sub

    Private Sub btn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn1.Click, btn2.Click, btn3.Click
        ' Cancel is the default for any button not matched below, such as btn3 in YesNoCancel or
        ' OK under style 256.
        mbResult = MsgBoxResult.Cancel
        If mbStyle = 256 Then
            If sender Is btn2 Then
                mbResult = MsgBoxResult.Ok
            End If
        ElseIf mbStyle = MsgBoxStyle.OkCancel Then
            If sender Is btn1 Then
                mbResult = MsgBoxResult.Ok
            End If
        ElseIf mbStyle = MsgBoxStyle.YesNo Then
            If sender Is btn1 Then
                mbResult = MsgBoxResult.Yes
            Else
                mbResult = MsgBoxResult.No
            End If
        ElseIf mbStyle = MsgBoxStyle.YesNoCancel Then
            If sender Is btn1 Then
                mbResult = MsgBoxResult.Yes
            ElseIf sender Is btn2 Then
                mbResult = MsgBoxResult.No
            End If
        Else    'mbStyle = MsgBoxStyle.OkOnly
            mbResult = MsgBoxResult.Ok
        End If
        ' Close raises Form_Closing, which stores the selection and rectangle before Open's
        ' ShowDialog returns.
        Me.Close()
    End Sub

    Private Sub btnPrint_Save_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrint_Save.Click

        ' Checks the list-box item count but hands the shared entry list to DumpToFile.
        If lbList.Items.Count > 0 Then
            'Needs to be shown MODAL otherwise the window will just let this window go on.
            DumpToFile.Open(list, "Temp.txt", "", sTitleBar, False, True)
        Else
            MsgBox("Nothing to print/save.")
        End If
    End Sub

    ''' <summary>
    ''' Owner-draws each row: selected rows get the highlight colour with white text, and unselected
    ''' rows at indices 2, 5, 8 and so on get Utilities.ALT_BACK_COLOR.
    ''' </summary>
    Private Sub lbList_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles lbList.DrawItem
        'Color the Items as per the User - See also lbList_SelectedIndexChanged code and dgv_CellFormatting code

        If e.Index >= 0 And e.Index < lbList.Items.Count Then
            Dim brush As System.Drawing.Brush
            If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds)
                brush = System.Drawing.Brushes.White
            Else
                If e.Index Mod 3 = 2 Then
                    ' This brush is created for each drawn row and disposed by Using; the system
                    ' brushes are shared and not disposed.
                    Using brushAlt As New SolidBrush(Utilities.ALT_BACK_COLOR)
                        e.Graphics.FillRectangle(brushAlt, e.Bounds)
                    End Using
                    brush = System.Drawing.Brushes.Black
                Else
                    e.Graphics.FillRectangle(SystemBrushes.Window, e.Bounds)
                    brush = System.Drawing.Brushes.Black
                End If
            End If
            e.Graphics.DrawString(lbList.Items(e.Index).ToString(), e.Font, brush, e.Bounds, StringFormat.GenericDefault)

            e.DrawFocusRectangle()
        End If
    End Sub
End Class
