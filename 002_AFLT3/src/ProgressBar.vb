''' <summary>
''' Manages up to two independent progress windows, slot 1 and slot 2, each tracked by a shared form
''' reference and a shared timer, and raises Common.bAbort when the user aborts. NewProgressBar_N
''' records the maximum, text, owner and style on the instance it is called on and starts the slot's
''' timer. The timer's tick runs CreateProgressBar, which builds the window and passes those values
''' to OpenPB. Update and increment calls act on the window once it exists and otherwise adjust the
''' recorded values. listPB holds the open windows and sets each new window's cascade offset.
''' </summary>
Public Class ProgressBar

#Region " User Routines "
    Private Shared frmProgressBar_1 As ProgressBar = Nothing
    Private Shared frmProgressBar_2 As ProgressBar = Nothing
    Private Shared tmrPB_1 As New Timer()
    Private Shared tmrPB_2 As New Timer()
    Private Shared listPB As New List(Of ProgressBar)
    Private nPBMax_1 As Long = 0
    Private nPBValue_1 As Long = 0
    Private sPBInform_1 As String = ""
    Private sPBOwner_1 As String = ""
    Private pbStyle_1 As ProgressBarStyle
    Private nPBMax_2 As Long = 0
    Private nPBValue_2 As Long = 0
    Private sPBInform_2 As String = ""
    Private sPBOwner_2 As String = ""
    Private pbStyle_2 As ProgressBarStyle

    Public Function IsProgressBarOpen_1() As Boolean
        ' A slot counts as open while its window exists or while its timer is still waiting to
        ' create it, so a second NewProgressBar_1 during the delay is ignored.
        Return (Not ((frmProgressBar_1 Is Nothing) AndAlso (Not tmrPB_1.Enabled)))
    End Function

    Public Function IsProgressBarOpen_2() As Boolean
        Return (Not ((frmProgressBar_2 Is Nothing) AndAlso (Not tmrPB_2.Enabled)))
    End Function

    Public Sub NewProgressBar_1(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String)
        NewProgressBar_1(nMax, sInform, sOwner, ProgressBarStyle.Continuous, True)
    End Sub

    ''' <summary>
    ''' The recorded values and the tick handler both belong to this instance, so pending updates
    ''' only reach the window when UpdateProgressBar_1 or IncProgressBar_1 is called on the same
    ''' object.
    ''' </summary>
    Public Sub NewProgressBar_1(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String, ByVal pbStyle As ProgressBarStyle, ByVal bDelay As Boolean)
        If Not IsProgressBarOpen_1() Then
            nPBMax_1 = nMax
            nPBValue_1 = 0
            sPBInform_1 = sInform
            sPBOwner_1 = sOwner
            pbStyle_1 = pbStyle
            ' Removing before adding leaves exactly one CreateProgressBar handler on the shared
            ' timer, even after repeated calls.
            RemoveHandler tmrPB_1.Tick, AddressOf Me.CreateProgressBar
            AddHandler tmrPB_1.Tick, AddressOf Me.CreateProgressBar
            ' With bDelay the window appears only if no close call arrives within 500 ms;
            ' otherwise the next tick creates it almost at once.
            If bDelay Then
                tmrPB_1.Interval = 500  ' msec
            Else
                tmrPB_1.Interval = 1
            End If
            tmrPB_1.Start()
            System.Windows.Forms.Application.DoEvents()
            Common.bAbort = False
        End If
    End Sub

    Public Sub NewProgressBar_2(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String)
        NewProgressBar_2(nMax, sInform, sOwner, ProgressBarStyle.Continuous, True)
    End Sub

    Public Sub NewProgressBar_2(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String, ByVal pbStyle As ProgressBarStyle, ByVal bDelay As Boolean)
        If Not IsProgressBarOpen_2() Then
            nPBMax_2 = nMax
            nPBValue_2 = 0
            sPBInform_2 = sInform
            sPBOwner_2 = sOwner
            pbStyle_2 = pbStyle
            RemoveHandler tmrPB_2.Tick, AddressOf Me.CreateProgressBar
            AddHandler tmrPB_2.Tick, AddressOf Me.CreateProgressBar
            If bDelay Then
                tmrPB_2.Interval = 500  ' msec
            Else
                tmrPB_2.Interval = 1
            End If
            tmrPB_2.Start()
            System.Windows.Forms.Application.DoEvents()
            Common.bAbort = False
        End If
    End Sub

    Public Sub UpdateProgressBar_1(ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)
        If Not frmProgressBar_1 Is Nothing Then
            frmProgressBar_1.btnAbort.Focus()
            ModifyPB(frmProgressBar_1, nMax, nValue, sInform)
        Else
            ' Before the window exists, -1 for a number or an empty string means keep the recorded
            ' value; the rest is applied when CreateProgressBar opens the window.
            If Not nMax = -1 Then nPBMax_1 = nMax
            If Not nValue = -1 Then nPBValue_1 = nValue
            If Not sInform = "" Then sPBInform_1 = sInform
        End If
        ' DoEvents lets the window repaint and an abort click be handled while the caller stays in
        ' its own loop.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub UpdateProgressBar_2(ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)
        If Not frmProgressBar_2 Is Nothing Then
            frmProgressBar_2.btnAbort.Focus()
            ModifyPB(frmProgressBar_2, nMax, nValue, sInform)
        Else
            If Not nMax = -1 Then nPBMax_2 = nMax
            If Not nValue = -1 Then nPBValue_2 = nValue
            If Not sInform = "" Then sPBInform_2 = sInform
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub IncProgressBar_1(ByVal nInc As Integer)
        ' Non-positive increments are ignored; a pending window accumulates the total without a
        ' limit, and OpenPB later clamps it to the maximum.
        If nInc > 0 Then
            If Not frmProgressBar_1 Is Nothing Then
                frmProgressBar_1.btnAbort.Focus()
                IncrementPB(frmProgressBar_1, nInc)
            Else
                nPBValue_1 = nPBValue_1 + nInc
            End If
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub IncProgressBar_2(ByVal nInc As Integer)
        If nInc > 0 Then
            If Not frmProgressBar_2 Is Nothing Then
                frmProgressBar_2.btnAbort.Focus()
                IncrementPB(frmProgressBar_2, nInc)
            Else
                nPBValue_2 = nPBValue_2 + nInc
            End If
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub CloseProgressBar_1()
        If Not frmProgressBar_1 Is Nothing Then
            frmProgressBar_1.Close()
            frmProgressBar_1 = Nothing
        End If
        ' Disabling the timer also cancels a window still waiting on its delay, so
        ' IsProgressBarOpen_1 becomes False.
        If Not tmrPB_1 Is Nothing Then tmrPB_1.Enabled = False
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub CloseProgressBar_2()
        If Not frmProgressBar_2 Is Nothing Then
            frmProgressBar_2.Close()
            frmProgressBar_2 = Nothing
        End If
        If Not tmrPB_2 Is Nothing Then tmrPB_2.Enabled = False
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub CloseProgressBars()
        CloseProgressBar_1()
        CloseProgressBar_2()
    End Sub
#End Region

    Private Sub ProgressBar_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CenterInform(Me)
    End Sub

    Private Sub Form_Closing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If sender Is Nothing Then CloseProgressBars()
        ' A window closed by the user frees its slot.
        If Me Is frmProgressBar_1 Then frmProgressBar_1 = Nothing
        If Me Is frmProgressBar_2 Then frmProgressBar_2 = Nothing
        ' Dropping the closed window from listPB shrinks the cascade offset given to the next
        ' window.
        listPB.Remove(Me)
    End Sub

#Region " ProgressBar routines "
    Private Sub CreateProgressBar(ByVal sender As Object, ByVal e As EventArgs)
        Dim tmrPB As Timer = CType(sender, Timer)
        ' The handler is detached so each NewProgressBar call produces one window; the timer ends
        ' stopped, so afterwards the slot counts as open only while its form exists.
        RemoveHandler tmrPB.Tick, AddressOf Me.CreateProgressBar
        tmrPB.Interval = 100
        tmrPB.Start()
        If sender Is tmrPB_1 Then
            If frmProgressBar_1 Is Nothing Then
                frmProgressBar_1 = New ProgressBar
                OpenPB(frmProgressBar_1, nPBMax_1, nPBValue_1, sPBInform_1, sPBOwner_1, pbStyle_1)
            End If
        Else
            If sender Is tmrPB_2 Then
                If frmProgressBar_2 Is Nothing Then
                    frmProgressBar_2 = New ProgressBar
                    OpenPB(frmProgressBar_2, nPBMax_2, nPBValue_2, sPBInform_2, sPBOwner_2, pbStyle_2)
                End If
            End If
        End If
        tmrPB.Stop()
    End Sub

    Private Sub OpenPB(ByRef pb As ProgressBar, ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String, ByVal sOwner As String, ByVal pbStyle As ProgressBarStyle)
        pb.Text = "Airfield Lights Toolkit"


        ' Each listed window shifts the new one down by a fifth of MainPanel's height and right by
        ' a fifth of its width; with one listed and MainPanel 800 by 600, the offset is 120 down
        ' and 160 right.
        pb.Top = My.Forms.MainPanel.Top + (My.Forms.MainPanel.Size.Height \ 5) * listPB.Count
        pb.Left = My.Forms.MainPanel.Left + (My.Forms.MainPanel.Size.Width \ 5) * listPB.Count
        listPB.Add(pb)

        pb.lblInform.Text = sInform
        pb.pbPB.Style = pbStyle
        ' A marquee bar shows no amount, so maximum and value are skipped for it.
        If pb.pbPB.Style = ProgressBarStyle.Marquee Then
            pb.pbPB.MarqueeAnimationSpeed = 100
        Else
            ' A negative maximum becomes 50, and one above Integer.MaxValue is clamped to fit the
            ' control's Integer; the value is capped at the maximum, and a negative value leaves
            ' it unchanged.
            If nMax >= 0 Then
                If nMax > Integer.MaxValue Then
                    nMax = Integer.MaxValue
                End If
            Else
                nMax = 50
            End If
            pb.pbPB.Maximum = CInt(nMax)
            pb.pbPB.Minimum = 0
            If nValue > pb.pbPB.Maximum Then
                pb.pbPB.Value = pb.pbPB.Maximum
            Else
                If nValue >= 0 Then pb.pbPB.Value = CInt(nValue)
            End If
        End If
        pb.Show()
        pb.BringToFront()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Shared Sub ModifyPB(ByVal pb As ProgressBar, ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)
        If Not (pb.pbPB.Style = ProgressBarStyle.Marquee) Then
            ' Here a negative maximum keeps the current one instead of defaulting to 50, and a
            ' negative value or empty text likewise leaves the bar or label as it is.
            If Not nMax < 0 Then
                If nMax > Integer.MaxValue Then
                    nMax = Integer.MaxValue
                End If
                pb.pbPB.Maximum = CInt(nMax)
            End If

            If nValue > pb.pbPB.Maximum Then
                pb.pbPB.Value = pb.pbPB.Maximum
            Else
                If nValue >= 0 Then pb.pbPB.Value = CInt(nValue)
            End If

        End If

        If Not sInform = "" Then
            pb.lblInform.Text = sInform
            CenterInform(pb)
        End If
    End Sub

    Private Shared Sub IncrementPB(ByVal pb As ProgressBar, ByVal nInc As Integer)
        ' Increments saturate at the maximum: a value of 95, a maximum of 100 and an increment of
        ' 10 give 100.
        If pb.pbPB.Value + nInc <= pb.pbPB.Maximum Then
            pb.pbPB.Value += nInc
        Else
            pb.pbPB.Value = pb.pbPB.Maximum
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub AutoIncrementPB(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim pb As ProgressBar
        ' Any timer other than tmrPB_1 selects slot 2, and a slot with no window is skipped.
        If sender Is tmrPB_1 Then
            pb = frmProgressBar_1
        Else
            pb = frmProgressBar_2
        End If
        If Not pb Is Nothing Then
            IncrementPB(pb, 1)
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Shared Sub CenterInform(ByVal pb As ProgressBar)
        Dim pt As System.Drawing.Point
        Dim nSX As Integer
        pt = pb.lblInform.Location
        nSX = pb.lblInform.Size.Width
        ' Only X changes: the label is centred across the form's outer width, so a 400-wide form
        ' and a 200-wide label give X = 100.
        pt.X = (pb.Size.Width - nSX) \ 2
        pb.lblInform.Location = pt
    End Sub

#End Region

    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbort.Click
        ' The clicked button's parent form picks the slot; anything other than slot 1 is treated
        ' as slot 2.
        If CType(sender, Button).Parent Is frmProgressBar_1 Then
            CloseProgressBar_1()
        Else
            CloseProgressBar_2()
        End If
        ' Common.bAbort stays True until a NewProgressBar call that opens a slot clears it.
        Common.bAbort = True
    End Sub
End Class
