' Shows a non-modal message window after a delay and closes it after a set time. All of its state
' sits in Shared fields, so only one box is held at a time. MsgBox_NonModal stores the text and
' options and arms tmrMB, whose one-shot tick creates a new form through OpenBox. That form's Load
' handler fills and places the label, and tmrMessageBox later closes it through CloseMsgBox.
' CloseMsgBox or the abort button can end it earlier.
Partial Class MessageBox_NonModal
    Inherits System.Windows.Forms.Form

    '*** MSG BOX (SCROLLING) parameters
    Private Shared sMBMessage As String = ""
    ''' <summary>
    ''' Holds -1 until a call sets it; MsgBox_NonModal always replaces it with a positive value.
    ''' </summary>
    Private Shared nMBCloseAfter As Integer = -1
    Private Shared bAbortButton As Boolean = False
    Private Shared tmrMB As Timer
    'moving  message box
    Private Shared frmMessageBox As MessageBox_NonModal = Nothing
    Private Shared tmrMessageBox As New Timer

    '====================================================================================================================================================
    '***** Scrolling MESSAGEBOX functions
    '====================================================================================================================================================

    Friend Sub MsgBox_NonModal(sMsg As String, nDelay As Integer, nClose As Integer, bAbortBtn As Boolean)

        ' Closing first means a new call replaces any box still open.
        If frmMessageBox IsNot Nothing Then : CloseMsgBox() : End If '*really should not happen here... but just in case

        sMBMessage = sMsg
        If nClose > 0 Then : nMBCloseAfter = nClose
        Else : nMBCloseAfter = 3000
        End If

        Me.Text = "Airfield Lights Toolbox"

        bAbortButton = bAbortBtn

        ' A zero delay becomes 10 ms. Stopping an existing tmrMB before setting the new Interval
        ' re-arms a pending open rather than scheduling a second one.
        If nDelay = 0 Then : nDelay = 10
        End If
        If tmrMB Is Nothing Then
            tmrMB = New Timer
            ' The handler is attached only when the timer is created, because OpenMsgBox_NonModal
            ' disposes it and sets it to Nothing after the first tick.
            AddHandler tmrMB.Tick, AddressOf OpenMsgBox_NonModal
        Else : tmrMB.Stop()
        End If
        tmrMB.Interval = nDelay
        tmrMB.Start()
    End Sub

    Friend Function IsMsgBoxOpen() As Boolean
        Return frmMessageBox IsNot Nothing
    End Function

    Private Sub OpenMsgBox_NonModal(sender As Object, e As EventArgs)
        tmrMB.Stop()
        tmrMB.Dispose()
        tmrMB = Nothing

        OpenBox(sMBMessage, nMBCloseAfter, bAbortButton)
    End Sub

    Public Sub CloseMsgBox()

        If tmrMB IsNot Nothing Then
            tmrMB.Stop()
            tmrMB.Dispose()
            tmrMB = Nothing
        End If

        If tmrMessageBox IsNot Nothing Then
            tmrMessageBox.Stop()
        End If

        CloseBox()
    End Sub

    Private Sub OpenBox(sMsg As String, nCloseAfter As Integer, bAbortBtn As Boolean)

        If frmMessageBox IsNot Nothing Then : CloseBox() : End If

        'moving message box
        frmMessageBox = New MessageBox_NonModal
        If nCloseAfter > 0 Then
            ' Removing before adding keeps a single handler on the shared timer however many boxes
            ' are opened.
            RemoveHandler tmrMessageBox.Tick, AddressOf CloseMessageBox
            AddHandler tmrMessageBox.Tick, AddressOf CloseMessageBox
            tmrMessageBox.Interval = nCloseAfter
            tmrMessageBox.Start()
        End If

        ' Show comes after frmMessageBox is assigned because MessageBox_Load reads that shared
        ' field.
        frmMessageBox.Show()
    End Sub

    Private Sub CloseMessageBox(sender As Object, e As EventArgs)
        If frmMessageBox IsNot Nothing Then : CloseMsgBox()
        End If
    End Sub

    Private Sub CloseBox()
        If frmMessageBox Is Nothing Then : Exit Sub : End If
        frmMessageBox.Close()
        frmMessageBox.Dispose()
        frmMessageBox = Nothing
    End Sub

    Private Sub MessageBox_Load(sender As Object, e As EventArgs) Handles Me.Load
        'set text 
        frmMessageBox.Text = "Airfield Lights Toolbox"
        frmMessageBox.lblMsg.Text = sMBMessage
        frmMessageBox.btnAbort.Visible = bAbortButton

        'position message in box
        Dim ptMargin As Point = Nothing
        Dim sz As Size = ClientSize
        sz.Width -= 50
        sz.Height -= 50
        lblMsg.MaximumSize = sz
        ptMargin.X = (ClientSize.Width - lblMsg.Size.Width) \ 2
        ' The label is centred across the width and, vertically, in the space above the abort
        ' button when it shows, or in the whole client area otherwise.
        ptMargin.Y = ((If(btnAbort.Visible, btnAbort.Location.Y, ClientSize.Height)) - lblMsg.Size.Height) \ 2
        lblMsg.Location = ptMargin

    End Sub

    Private Sub btnAbort_Click(sender As Object, e As EventArgs) Handles btnAbort.Click
        ' Stopping the close timer first keeps it from firing for a box that is already gone;
        ' bAbort is set to True before the form closes.
        tmrMessageBox.Stop()
        bAbort = True
        CloseBox()
    End Sub

End Class
