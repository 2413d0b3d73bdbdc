''' <summary>
''' Shows one non-modal message window at a time, opened after a short delay and closed
''' automatically. MsgBox_NonModal clears any earlier box, stores the text and close time in shared
''' fields, and arms a one-shot timer whose tick calls OpenBox. OpenBox creates the form and starts
''' the shared close timer, whose tick runs CloseMsgBox. The new form reads its text from the shared
''' field when it loads.
''' </summary>
Public Class MessageBox_NonModal
    Private Shared frmMessageBox As MessageBox_NonModal = Nothing
    Private Shared tmrMessageBox As New Timer()
    Private Shared sMBMessage As String = ""
    Private Shared nMBCloseAfter As Integer = -1 ' Don't close MBox

    Friend Const CONFIRM_MSG_DURATION = 2000
    Private Shared tmrMB As Timer

    Friend Sub MsgBox_NonModal(ByVal sMsg As String, ByVal nDelay As Integer, ByVal nClose As Integer)
        CloseMsgBox()
        sMBMessage = sMsg
        ' A non-positive close time falls back to CONFIRM_MSG_DURATION, so a box opened through
        ' this method always closes itself.
        If nClose > 0 Then
            nMBCloseAfter = nClose
        Else
            nMBCloseAfter = CONFIRM_MSG_DURATION
        End If
        ' A zero delay becomes 10 ms, so the box still opens from a later timer tick after the
        ' caller returns to the message loop.
        If nDelay = 0 Then nDelay = 10
        If tmrMB Is Nothing Then
            tmrMB = New Timer
            AddHandler tmrMB.Tick, AddressOf OpenMsgBox_NonModal
        Else
            tmrMB.Stop()
        End If
        tmrMB.Interval = nDelay
        tmrMB.Start()
    End Sub

    Friend Function IsMsgBoxOpen() As Boolean
        Return frmMessageBox IsNot Nothing
    End Function

    Private Sub OpenMsgBox_NonModal(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The delay timer is one-shot: it is discarded here, so the next MsgBox_NonModal call
        ' builds a fresh one.
        tmrMB.Stop()
        tmrMB.Dispose()
        tmrMB = Nothing
        OpenBox(sMBMessage, nMBCloseAfter)
    End Sub

    Public Sub CloseMsgBox()
        If Not tmrMB Is Nothing Then
            tmrMB.Stop()
            tmrMB.Dispose()
            tmrMB = Nothing
        End If

        If Not tmrMessageBox Is Nothing Then
            tmrMessageBox.Stop()
        End If
        CloseBox()
    End Sub


    Private Sub OpenBox(ByVal sMsg As String, ByVal nCloseAfter As Integer)
        If Not frmMessageBox Is Nothing Then
            CloseBox()
        End If
        frmMessageBox = New MessageBox_NonModal
        If nCloseAfter > 0 Then
            RemoveHandler tmrMessageBox.Tick, AddressOf CloseMessageBox
            AddHandler tmrMessageBox.Tick, AddressOf CloseMessageBox
            tmrMessageBox.Interval = nCloseAfter
            tmrMessageBox.Start()
        End If
        frmMessageBox.Show()
    End Sub


    Private Sub CloseMessageBox(ByVal sender As Object, ByVal e As System.EventArgs)
        CloseMsgBox()
    End Sub

    Private Sub CloseBox()
        If Not frmMessageBox Is Nothing Then
            frmMessageBox.Close()
            frmMessageBox = Nothing
        End If
    End Sub

    Private Sub MessageBox_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' A box the user closes is no longer open.
        If frmMessageBox Is Me Then frmMessageBox = Nothing
    End Sub

    Private Sub MessageBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Airfield Lights Toolkit"
        ' The text comes from the shared field set by MsgBox_NonModal, because the form is created
        ' without any argument.
        lblMsg.Text = sMBMessage
        Dim sz As Size = Me.ClientSize
        sz.Width = sz.Width - 50
        sz.Height = sz.Height - 50
        lblMsg.MaximumSize = sz
        ' The label may grow to the client area less 50 pixels and is centred with integer
        ' division: a 300 by 200 client area and a 100 by 40 label put it at (100, 80).
        lblMsg.Location = New Point((Me.ClientSize.Width - lblMsg.Size.Width) \ 2, (Me.ClientSize.Height - lblMsg.Size.Height) \ 2)
    End Sub
End Class
