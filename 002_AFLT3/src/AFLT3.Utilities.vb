#Region "Imports directives"
Imports System.IO
Imports System.Text.RegularExpressions
#End Region

''' <summary>
''' Module members are reachable from the whole assembly without qualifying them by the module name.
''' </summary>
Friend Module Utilities

#Region "Shared declarations"
    ''' <summary>
    ''' Background colour LoadListView gives every third row (list indices 2, 5, 8 and so on); it is
    ''' a field, so other code may change it before a list is loaded.
    ''' </summary>
    Friend ALT_BACK_COLOR As System.Drawing.Color = System.Drawing.Color.AntiqueWhite
#End Region

#Region "Make unique list item function"

    'Create unique list from list of integers
    ' -- List of integers must be sorted 
    Friend Function UniqueList_Str(ByRef list As List(Of Integer)) As List(Of String)
        ' Result list; it stays empty when the input list is Nothing.
        Dim list_str As New List(Of String)
        If list IsNot Nothing Then
            ' The list is sorted in place, so the caller's list ends up sorted and without
            ' duplicates, in addition to the strings being returned.
            list.Sort()
            Dim nItem As Integer
            ' Walking backwards from the second-to-last index means RemoveAt only shifts items
            ' already checked. Example: {3, 1, 3} sorts to {1, 3, 3}; at index 1 the pair 3, 3
            ' drops index 1, leaving {1, 3}, and the result is {"1", "3"}.
            For nItem = list.Count - 2 To 0 Step -1
                If list(nItem) = list(nItem + 1) Then
                    list.RemoveAt(nItem)
                End If
            Next
            Dim I As Integer
            For I = 0 To list.Count - 1
                ' ToString uses the current culture's integer format.
                list_str.Add(list(I).ToString)
            Next
        End If
        Return list_str
    End Function

    'Create unique list from list of strings
    ' -- List of strings must be sorted 
    Friend Function UniqueList_Str(ByRef list As List(Of String)) As List(Of String)
        ' Unlike the integer overload, the same list object is returned, sorted with the default
        ' string comparer and with adjacent items that are equal by the = operator removed;
        ' Nothing in gives Nothing out.
        If list IsNot Nothing Then
            list.Sort()
            Dim nItem As Integer
            For nItem = list.Count - 2 To 0 Step -1
                If list(nItem) = list(nItem + 1) Then list.RemoveAt(nItem)
            Next
        End If
        Return list
    End Function


    'Add unique integer to list
    ' -- Returns True if Nitem actually added.
    Friend Function MakeUniqueList(ByRef list As List(Of Integer), ByVal nItem As Integer) As Boolean
        If list IsNot Nothing Then
            ' BinarySearch with the default comparer needs the list in ascending order; a miss
            ' returns the bitwise complement of the index where the item belongs.
            Dim nResult As Integer = list.BinarySearch(nItem)
            ' Xor -1 flips every bit, undoing the complement. Example: list {2, 5, 9} and 7: the
            ' search returns -3, -3 Xor -1 is 2, so 7 goes to index 2 giving {2, 5, 7, 9} and True
            ' is returned; adding 5 again finds index 1, inserts nothing and returns False.
            If nResult < 0 Then list.Insert(nResult Xor -1, nItem)
            Return nResult < 0
        Else
            Return False
        End If
    End Function

    'Add unique string to list
    ' -- Returns True if sItem actually added.
    Friend Function MakeUniqueList(ByRef list As List(Of String), ByVal sItem As String) As Boolean
        If list IsNot Nothing Then
            ' The search uses AsciiCompare, so the list must be kept in case-insensitive ordinal
            ' order, which inserting at the found position preserves; "abc" and "ABC" count as the
            ' same item.
            Dim nResult As Integer = list.BinarySearch(sItem, New AsciiCompare)
            ' On a miss, the item one past the insertion point is also checked with a
            ' case-insensitive ordinal Equals; a match turns nResult positive so nothing is
            ' inserted. Example: list {"a", "b", "c"} and "bb": the search gives -3, -nResult is
            ' 3, not below Count, so nResult stays -3 and "bb" goes in at index 2.
            If nResult >= 0 OrElse -nResult >= list.Count OrElse Not list.Item(-nResult).Equals(sItem, StringComparison.OrdinalIgnoreCase) Then
            Else
                nResult = -nResult
            End If
            If nResult < 0 Then list.Insert(nResult Xor -1, sItem)
            Return nResult < 0
        Else
            Return False
        End If
    End Function

    'Make unique item in listwith count (string with "," concatenation)
    ' -- Returns True if new item is added.
    Friend Function MakeUniqueListandCount_Str(ByRef list As List(Of String), ByVal sItem As String, ByVal nInc As Integer) As Boolean
        If list IsNot Nothing Then
            ' Entries are "name,count". A bare name sorts just before its own entry because it is
            ' a shorter prefix, so the search misses and -result-1 is the insertion index, which
            ' is where that entry sits when present. Example: {"abc,3", "abd,1"} and "abc": the
            ' search gives -1, so nResult is 0 and list(0) is checked.
            Dim nResult As Integer = -list.BinarySearch(sItem, New AsciiCompare) - 1
            ' When no entry at that index starts with the name plus a comma, a new entry with the
            ' increment as its first count is inserted there, or appended when the index is past
            ' the end.
            If nResult >= list.Count OrElse Not list.Item(nResult).StartsWith(sItem & ",") Then
                list.Insert(nResult, sItem & "," & nInc.ToString)
                Return True
            Else
                Dim sText As String = list.Item(nResult)
                ' The count starts just after the first comma.
                Dim nCommaPos As Integer = sText.IndexOf(",") + 1
                ' Val reads the leading number of the count part, the increment is added and the
                ' entry rewritten. Example: "abc,3" with nInc 2 becomes "abc,5" and False is
                ' returned.
                list.Item(nResult) = sText.Substring(0, nCommaPos) & (Val(sText.Substring(nCommaPos)) + nInc).ToString
                Return False
            End If
        Else
            Return False
        End If
    End Function

    'Make unique item message for list (string or integer -- integer is cast to string.)
    Friend Function UniqueListMsg(ByRef list As List(Of String), ByVal bList As Boolean) As String
        ' The caller's list is sorted in place with AsciiCompare before the text is built; an
        ' empty list gives "". Items are trimmed but duplicates are kept.
        Dim sList As String = ""
        Dim nItem As Integer
        Dim sSeparatorLast As String
        Dim nItemMax As Integer = list.Count - 1
        If nItemMax >= 0 Then
            list.Sort(New AsciiCompare)
            If bList Then
                ' List form: a leading line break, then each item on its own line, so the text
                ' starts with two line breaks. Example: {"b", "a"} gives newline, newline, "a",
                ' newline, "b".
                sList = vbNewLine
                For nItem = 0 To nItemMax
                    sList &= vbNewLine & list(nItem).Trim
                Next
            Else
                ' Sentence form: items joined by ", " with " and " before the last. Example: {"c",
                ' "a", "b"} gives "a, b and c"; two items give "a and b"; one item gives just that
                ' item.
                For nItem = 0 To nItemMax
                    If nItem > 0 Then
                        If nItem = nItemMax Then
                            sSeparatorLast = " and "
                        Else
                            sSeparatorLast = ", "
                        End If
                    Else
                        sSeparatorLast = ""
                    End If
                    sList &= sSeparatorLast & list(nItem).Trim
                Next
            End If
        End If
        Return sList
    End Function

    ''' <summary>
    ''' Same as the string overload but sorted numerically. Example: {10, 2, 7} in sentence form
    ''' gives "2, 7 and 10", not the text order "10, 2 and 7".
    ''' </summary>
    Friend Function UniqueListMsg(ByRef list As List(Of Integer), ByVal bList As Boolean) As String
        Dim sList As String = ""
        Dim nItem As Integer
        Dim sSeparatorLast As String
        Dim nItemMax As Integer = list.Count - 1
        If nItemMax >= 0 Then
            list.Sort()
            If bList Then
                sList = vbNewLine
                For nItem = 0 To nItemMax
                    sList &= vbNewLine & list(nItem).ToString
                Next
            Else
                For nItem = 0 To nItemMax
                    If nItem > 0 Then
                        If nItem = nItemMax Then
                            sSeparatorLast = " and "
                        Else
                            sSeparatorLast = ", "
                        End If
                    Else
                        sSeparatorLast = ""
                    End If
                    sList &= sSeparatorLast & list(nItem).ToString
                Next
            End If
        End If
        Return sList
    End Function

    ''' <summary>
    ''' The label comes before the number even though the number is the first argument. Example: (3,
    ''' "Count: ") gives a line break then "Count: 3".
    ''' </summary>
    Friend Function MsgNewLine(ByVal nItem As Integer, ByVal sItem As String) As String
        Return vbNewLine & sItem & nItem.ToString
    End Function

#End Region

#Region "List_String functions"

    ''' <summary>
    ''' Items are added to whatever sMsg already holds, with no break between the old text and the
    ''' first item. Example: sMsg "X" and {"a", "b"} gives "Xa", a line break and "b"; an empty list
    ''' leaves sMsg unchanged.
    ''' </summary>
    Friend Sub AddListToString(ByRef list As List(Of String), ByRef sMsg As String)
        Dim sItem As String
        ' Each item is appended to sMsg followed by a line break, and the last line break is then
        ' removed.
        For Each sItem In list
            sMsg &= sItem & vbNewLine
        Next
        If list.Count > 0 Then sMsg = sMsg.Substring(0, sMsg.Length - vbNewLine.Length)
    End Sub

    ''' <summary>
    ''' Splits on the full vbNewLine sequence and appends each piece to list; text with no break
    ''' adds one item, an empty string adds one empty item and a trailing break adds an empty last
    ''' item.
    ''' </summary>
    Friend Sub AddStringToList(ByVal s As String, ByRef list As List(Of String))
        Dim nStart As Integer
        Dim nLenEOL As Integer = vbNewLine.Length
        Dim n As Integer
        Do
            ' IndexOf runs on the remaining text, so n is an offset from nStart. Example: "a",
            ' newline, "b": n is 1, "a" is added and nStart moves past the break; the rest "b" has
            ' no break, so it is added and the loop ends.
            n = s.Substring(nStart).IndexOf(vbNewLine)
            If n >= 0 Then
                list.Add(s.Substring(nStart, n))
                nStart += n + nLenEOL
            Else
                list.Add(s.Substring(nStart))
                Exit Do
            End If
        Loop
    End Sub

    Friend Sub ListBySplit(ByRef list As List(Of String), ByVal contents As String, ByVal sep As String)
        ' An empty string adds nothing, where Split would give one empty element; otherwise every
        ' piece is appended, including empty ones between adjacent separators, and existing items
        ' are kept.
        If contents <> "" Then
            Dim a As String() = Split(contents, sep)
            Dim i As Integer
            For i = 0 To a.Count - 1
                list.Add(a(i))
            Next
        End If
    End Sub

    Friend Function ListJoin(ByRef list As List(Of String), ByVal sep As String) As String
        Dim s As String = ""
        Dim i As Integer
        For i = 0 To list.Count - 1
            ' Each item is preceded by the separator and the first separator is cut off below.
            ' Example: {"a", "b"} with ";" builds ";a;b" and returns "a;b"; an empty list returns
            ' "".
            s &= sep & list.Item(i)
        Next
        If s <> "" Then
            Return s.Substring(sep.Length)
        Else
            Return ""
        End If
    End Function

#End Region

#Region "Create, configure and show screen and print objects (GroupBox, textbox, combobox, checkbox, updown box, button, )"

    Friend Function ConfigureGroupBox(ByVal radiobuttons() As RadioButton, _
     ByVal nLines As Integer, _
     ByVal bUniform As Boolean, _
     ByVal bCenter As Boolean, _
     ByRef frm As Form _
    ) As Size

        ' Same layout with no allowance for a group box title.
        Return ConfigureGroupBox(radiobuttons, _
                                 nLines, _
                                 bUniform, _
                                 bCenter, _
                                 frm, _
                                 False)
End Function

    Friend Function ConfigureGroupBox(ByVal radiobuttons() As RadioButton, _
     ByVal nLines As Integer, _
     ByVal bUniform As Boolean, _
     ByVal bCenter As Boolean, _
     ByRef frm As Form, _
     ByVal bTitle As Boolean _
    ) As Size

        'Configure radiobuttons in a group box.
        '   Horizontally across a Groupbox, by 
        '   -------------------------------------
        '    (1) N - Number of lines to show
        '    (2) Uniform spacing
        '    (3) center each row

        If nLines < 0 Then nLines = radiobuttons.Count
        ' Buttons per row rounds (count + 1) / lines down, never below 1. Example: 5 buttons on 2
        ' lines gives 3 per row; a negative nLines sets one line per button, which gives one
        ' button per row once there are two or more.
        Dim nCountPerLine As Integer = Math.Max((radiobuttons.Count + 1) \ nLines, 1)
        ' Rows start three quarters of a font height in and the first row sits one font height
        ' down; positions are relative to the group box.
        Dim x As Integer = frm.Font.Height * 3 \ 4
        Dim y As Integer = frm.Font.Height
        Dim nShift As Integer
        Dim nWidth As Integer = 0

        Dim i, j As Integer
        Dim nYMax As Integer
        Dim yShift As Integer


        'If the group box title is being shown,
        '   then add a half space to offset the 
        '   first row going down
        If bTitle Then y += frm.Font.Height \ 2

        Dim rb As RadioButton
        Dim ptFirst As Point
        nYMax = 0
        ' Uniform spacing uses the widest non-Nothing button as every slot's width.
        If bUniform Then
            For Each rb In radiobuttons
                If rb IsNot Nothing Then nWidth = Math.Max(nWidth, rb.Width)
            Next
        End If

        For i = 0 To radiobuttons.Count - 1
            ' A new row starts each time the index is a multiple of the per-row count while more
            ' than one line is left; counting nLines down makes the last line take any extra
            ' buttons.
            If i > 0 And i Mod nCountPerLine = 0 And nLines > 1 Then
                nLines -= 1
                ' Despite its name nYMax holds the widest row's right edge, an x value, later used
                ' as the box width.
                nYMax = Math.Max(nYMax, x)
                x = frm.Font.Height * 3 \ 4
                ' yShift becomes one font height once a non-Nothing button starts a row and keeps
                ' that value, so rows step two font heights apart; before that a row steps only
                ' one.
                If radiobuttons(i) IsNot Nothing Then yShift = frm.Font.Height
                y += frm.Font.Height + yShift
            End If
            ' Nothing entries get no position but still use a slot, half a font height wide when
            ' spacing is not uniform.
            If radiobuttons(i) IsNot Nothing Then radiobuttons(i).Location = New Point(x, y)
            If bUniform Then
                x += nWidth
            Else
                If radiobuttons(i) IsNot Nothing Then
                    x += radiobuttons(i).Width
                Else
                    x += frm.Font.Height \ 2
                End If
            End If
            ' Gap after every slot. Example: font height 16 and uniform width 80 put buttons at x
            ' 12, 104 and 196.
            x += frm.Font.Height * 3 \ 4
        Next
        ' The last row has not been compared yet, so its end is included here.
        nYMax = Math.Max(x, nYMax)
        If bCenter Then
            'Center each line
            ptFirst = radiobuttons(0).Location
            yShift = ptFirst.Y
            nShift = 0
            ' The loop runs one past the end so that i = Count flushes the last row; OrElse keeps
            ' the array from being read at that index.
            For i = 0 To radiobuttons.Count
                ' A row ends when a button lies lower than yShift; its shift is half the space
                ' between nYMax and the row's right edge plus half a font height. Example: nYMax
                ' 300, last button ending at 220, font height 16: (300 - 228) \ 2 moves the row 36
                ' right.
                If i = radiobuttons.Count OrElse (Not radiobuttons(i) Is Nothing AndAlso radiobuttons(i).Location.Y > yShift) Then
                    'Start of a new line
                    'Center items on previous line
                    x = (nYMax - (radiobuttons(i - 1).Location.X + radiobuttons(i - 1).Width + frm.Font.Height \ 2)) \ 2
                    ' Every button of the finished row, from nShift up to i - 1, moves right by
                    ' the same amount, which keeps their spacing.
                    For j = nShift To i - 1
                        radiobuttons(j).Location = New Point(radiobuttons(j).Location.X + x, radiobuttons(j).Location.Y)
                    Next
                    If i = radiobuttons.Count Then Exit For
                    nShift = i
                    yShift = radiobuttons(i).Location.Y
                End If
            Next
        End If
        ' Width drops the half font height gap after the widest row; height adds two font heights
        ' below the last row's top.
        Return New Size(nYMax - frm.Font.Height \ 2, y + frm.Font.Height + frm.Font.Height)
    End Function

    ''' <summary>
    ''' Unlike the form overload, this one measures with the group box's own font, sizes the box
    ''' itself and returns nothing; it neither centres rows nor skips Nothing entries.
    ''' </summary>
    Friend Sub ConfigureGroupBox(ByVal radiobuttons() As RadioButton, _
     ByVal nLines As Integer, _
     ByVal bUniform As Boolean, _
     ByRef gb As GroupBox _
    )

        'Configure radiobuttons in a group box.
        '   Horizontally across a Groupbox, by 
        '   -------------------------------------
        '    (1) N - Number of lines to show
        '    (2) Uniform spacing
        '    (3) center each row

        If nLines < 0 Then nLines = radiobuttons.Count
        ' Buttons per row as (count + 1) \ lines. Example: 7 buttons on 3 lines gives 2 per row,
        ' and the buttons fill 4 rows because here no line count stops new rows.
        Dim nCountPerLine As Integer = (radiobuttons.Count + 1) \ nLines
        Dim x As Integer = gb.Font.Height \ 2
        ' y starts one font height above zero because the row step at index 0 adds two font
        ' heights, so the first row sits one font height down.
        Dim y As Integer = -gb.Font.Height
        Dim nWidth As Integer

        Dim i As Integer

        ' A non-empty title moves every row down half a font height.
        If gb.Text <> "" Then y += gb.Font.Height \ 2 '24Oct2016 heights must be halved as the fonts are half height
        If bUniform Then
            Dim rb As RadioButton
            For Each rb In radiobuttons
                ' Uniform width is the widest button; every entry must be non-Nothing here.
                nWidth = Math.Max(nWidth, rb.Width)
            Next
        End If
        For i = 0 To radiobuttons.Count - 1
            If i Mod nCountPerLine = 0 Then
                x = gb.Font.Height \ 2 '24Oct2016 heights must be halved as the fonts are half height
                y += gb.Font.Height + gb.Font.Height
            End If
            radiobuttons(i).Location = New Point(x, y)
            If bUniform Then
                x += nWidth
            Else
                x += radiobuttons(i).Width
            End If
            ' One font height separates slots.
            x += gb.Font.Height
        Next
        ' Width comes from the final x, the end of the last row plus its gap less half a font
        ' height; height adds two font heights below the last row's top.
        gb.Size = New Size(x - gb.Font.Height \ 2, y + gb.Font.Height + gb.Font.Height)

    End Sub

    Friend Function ConfigureGroupBox(ByRef lbl As Label, _
        ByVal sLblPosn As String, _
        ByRef gb As GroupBox, _
        ByRef rb() As RadioButton, _
        ByVal nLines As Integer, _
        ByVal bUniform As Boolean, _
        ByVal bCenter As Boolean, _
        ByVal x As Integer, _
        ByVal y As Integer, _
        ByVal width As Integer, _
        ByVal depth As Integer, _
         ByRef frm As Form _
    ) As System.Drawing.Size

        ' Lays out the buttons through the form overload, passing False for uniform spacing and
        ' centring rows only when nLines is positive, and takes its returned size as the box size.
        gb.Size = ConfigureGroupBox(rb, nLines, False, nLines > 0, frm)
        Dim lbl_gb As Size
        Dim i As Integer
        ' A titled box moves every button down half a font height afterwards; the box size is not
        ' changed for this.
        If gb.Text <> "" Then
            For i = 0 To rb.Count - 1
                rb(i).Location = New Point(rb(i).Location.X, rb(i).Location.Y + frm.Font.Height \ 2)
            Next
        End If

        ' With no label, or a label with empty text, only the box is placed and the combined size
        ' is the box size.
        If lbl Is Nothing OrElse lbl.Text = "" Then
            lbl_gb = gb.Size
            gb.Location = New Point(x, y)
        ElseIf sLblPosn = "<" Then
            ' "<" puts the label left of the box, ">" right, "^" above, and any other value below;
            ' sideways layouts centre both vertically in the taller of the two. Example for "<":
            ' label 60 by 20, box 200 by 80, font height 16: combined 268 by 80, label at (x, y +
            ' 30), box at (x + 68, y).
            lbl_gb = New Size(lbl.Width + frm.Font.Height \ 2 + gb.Width, Math.Max(lbl.Height, gb.Height))
            lbl.Location = New Point(x, y + (lbl_gb.Height - lbl.Height) \ 2)
            gb.Location = New Point(x + lbl.Width + frm.Font.Height \ 2, y + (lbl_gb.Height - gb.Height) \ 2)
        ElseIf sLblPosn = ">" Then
            lbl_gb = New Size(lbl.Width + frm.Font.Height \ 2 + gb.Width, Math.Max(lbl.Height, gb.Height))
            gb.Location = New Point(x, y + (lbl_gb.Height - gb.Height) \ 2)
            lbl.Location = New Point(x + gb.Width + frm.Font.Height \ 2, y + (lbl_gb.Height - lbl.Height) \ 2)
        ElseIf sLblPosn = "^" Then
            ' Above: the combined height allows a quarter font height, but the box is placed
            ' directly under the label; both are centred across the wider of the two.
            lbl_gb = New Size(Math.Max(lbl.Width, gb.Width), lbl.Height + gb.Height + frm.Font.Height \ 4)
            lbl.Location = New Point(x + (lbl_gb.Width - lbl.Width) \ 2, y)
            gb.Location = New Point(x + (lbl_gb.Width - gb.Width) \ 2, y + lbl.Height)
        Else
            ' Below: the label sits half a font height under the box.
            lbl_gb = New Size(Math.Max(lbl.Width, gb.Width), lbl.Height + gb.Height + frm.Font.Height \ 2)
            gb.Location = New Point(x + (lbl_gb.Width - gb.Width) \ 2, y)
            lbl.Location = New Point(x + (lbl_gb.Width - lbl.Width) \ 2, y + gb.Height + frm.Font.Height \ 2)
        End If
        ' Centring moves label and box together by half the spare space of the given width or
        ' depth; a width or depth of zero or less leaves that direction alone. Example: width 400
        ' and combined width 268 move both 66 right.
        If bCenter Then
            If lbl IsNot Nothing Then
                If width > 0 Then lbl.Location = New Point(lbl.Location.X + (width - lbl_gb.Width) \ 2, lbl.Location.Y)
                If depth > 0 Then lbl.Location = New Point(lbl.Location.X, lbl.Location.Y + (depth - lbl_gb.Height) \ 2)
            End If
            If width > 0 Then gb.Location = New Point(gb.Location.X + (width - lbl_gb.Width) \ 2, gb.Location.Y)
            If depth > 0 Then gb.Location = New Point(gb.Location.X, gb.Location.Y + (depth - lbl_gb.Height) \ 2)
        End If
        ' The returned size is at least the requested width and depth, so callers can step by the
        ' reserved area.
        If width > lbl_gb.Width Then lbl_gb.Width = width
        If depth > lbl_gb.Height Then lbl_gb.Height = depth
        Return lbl_gb
    End Function
    ''' <summary>
    ''' Every button gets the same size: the widest measured caption plus space on each side, and
    ''' two and a half font heights tall. Example: font height 16, widest caption 50 pixels and
    ''' space 10 give 70 by 40 for all of them.
    ''' </summary>
    Friend Function UniformButtonSize(ByVal buttons() As Button, _
                                   ByVal space As Integer, _
                                   ByRef frm As Form _
    ) As System.Drawing.Size

        Dim width As Integer = 0
        Dim height As Integer = frm.Font.Height + frm.Font.Height + frm.Font.Height \ 2
        ' Two frm.font.height added to height to account for a carriage return ahead of
        'the OK/Cancel buttons.  Also, allowance for multi-line buttons.
        Dim RH As Graphics = frm.CreateGraphics
        ' Finally disposes the Graphics from CreateGraphics even when measuring throws.
        Try
            Dim btnItem As Button
            For Each btnItem In buttons
                ' An empty array leaves width 0.
                width = Math.Max(width, CInt(RH.MeasureString(btnItem.Text, frm.Font).Width) + space * 2)
            Next
        Finally
            If RH IsNot Nothing Then RH.Dispose()
        End Try

        Dim i As Integer
        For i = 0 To buttons.Length - 1
            buttons(i).Size = New Size(width, height)
        Next
        Return New Size(width, height)
    End Function

    ''' <summary>
    ''' Buttons are placed left to right at one y; the returned x includes a trailing space.
    ''' Example: x 10, widths 70 and 70, space 5 place them at 10 and 85 and return 160.
    ''' </summary>
    Friend Function ShowButtons_H( _
                                 ByVal buttons() As Button, _
                                 ByVal x As Integer, _
                                 ByVal y As Integer, _
                                 ByVal space As Integer _
    ) As Integer
        ' Returns exit X coordinate

        Dim btnItem As Button
        For Each btnItem In buttons
            btnItem.Location = New Point(x, y)
            x += btnItem.Width + space
        Next

        Return x

    End Function

    ''' <summary>
    ''' Same pattern downwards: the returned y is below the last button plus one space.
    ''' </summary>
    Friend Function ShowButtons_V( _
                                 ByVal buttons() As Button, _
                                 ByVal x As Integer, _
                                 ByVal y As Integer, _
                                 ByVal space As Integer _
    ) As Integer
        ' Returns exit Y coordinate

        Dim btnItem As Button
        For Each btnItem In buttons
            btnItem.Location = New Point(x, y)
            y += btnItem.Height + space
        Next

        Return y

    End Function

    ''' <summary>
    ''' Computes the size ShowCheckBoxes would cover for the same arguments without moving anything.
    ''' </summary>
    Friend Function CheckBoxesExtent(ByVal checkboxes() As CheckBox, _
     ByVal nLines As Integer, _
     ByVal space_H As Integer, _
     ByVal space_V As Integer, _
     ByVal bUniform As Boolean _
    ) As System.Drawing.Size

        If nLines < 0 Then nLines = checkboxes.Count
        ' Per-row count as (count + 1) \ lines. Example: 5 boxes on 2 lines gives 3 per row.
        Dim nCountPerLine As Integer = (checkboxes.Count + 1) \ nLines
        Dim boxwidth As Integer = 0
        Dim CBSize As Size
        Dim x_extent As Integer = 0
        Dim Ystart As Integer = 0
        Dim i As Integer
        Dim chkItem As CheckBox
        If bUniform Then
            boxwidth = 0
            For Each chkItem In checkboxes
                If chkItem.Width > boxwidth Then boxwidth = chkItem.Width
            Next
        End If
        For i = 0 To checkboxes.Count - 1
            If i > 0 And i Mod nCountPerLine = 0 Then
                x_extent = 0
                ' Ystart is the top of the new row: the height so far plus the vertical space.
                Ystart = CBSize.Height + space_V
            End If
            If bUniform Then
                x_extent += boxwidth
            Else
                x_extent += checkboxes(i).Width
            End If
            ' Width is the widest row without its trailing space.
            If x_extent > CBSize.Width Then CBSize.Width = x_extent
            x_extent += space_H
            ' Height is set from the first box, then from the first box of each later row, since
            ' after that update Ystart is no longer above the height. Example: 5 boxes 20 high
            ' with space_V 4 and 3 per row give height 20, then 24 + 20 = 44.
            If i = 0 Then
                CBSize.Height = checkboxes(i).Height
            ElseIf Ystart > CBSize.Height Then
                CBSize.Height = Ystart + checkboxes(i).Height
            End If
        Next

        Return CBSize

    End Function

    ''' <summary>
    ''' Places boxes row by row from xStart, yStart with the same per-row rule as CheckBoxesExtent.
    ''' </summary>
    Friend Function ShowCheckBoxes( _
                                   ByVal checkboxes() As CheckBox, _
                                     ByVal xStart As Integer, _
                                     ByVal yStart As Integer, _
                                     ByVal nLines As Integer, _
                                     ByVal space_H As Integer, _
                                     ByVal space_V As Integer, _
                                     ByVal bUniform As Boolean _
    ) As System.Drawing.Point
        ' Returns maximum Y and maximum X coordinates on last line

        If nLines < 0 Then nLines = checkboxes.Count
        Dim nCountPerLine As Integer = (checkboxes.Count + 1) \ nLines
        Dim x As Integer = xStart
        Dim y As Integer = yStart
        Dim xMax As Integer = 0
        Dim boxwidth As Integer = 0
        Dim i As Integer
        Dim chkItem As CheckBox
        If bUniform Then
            boxwidth = 0
            For Each chkItem In checkboxes
                If chkItem.Width > boxwidth Then boxwidth = chkItem.Width
            Next
        End If
        For i = 0 To checkboxes.Count - 1
            If i > 0 And i Mod nCountPerLine = 0 Then
                x = xStart
                ' Each row steps down by the height of the last box on the previous row plus
                ' space_V.
                y += checkboxes(i - 1).Height + space_V
            End If
            checkboxes(i).Location = New Point(x, y)
            If bUniform Then
                x += boxwidth
            Else
                x += checkboxes(i).Width
            End If
            If x > xMax Then xMax = x
            x += space_H
        Next

        ' Returns the widest row's right edge without trailing space, and the last row's top plus
        ' the first box's height; the array must not be empty.
        Return New Point(xMax, y + checkboxes(0).Height)

    End Function

    ''' <summary>
    ''' The label goes to the right of the text box, its middle level with the box's middle.
    ''' Example: box 20 high and label 14 high put the label 3 lower than y.
    ''' </summary>
    Friend Function ShowTextBox( _
                               ByVal tb As TextBox, _
                               ByVal lbl As Label, _
                               ByVal x As Integer, _
                               ByVal y As Integer, _
                               ByVal space_H As Integer _
    ) As System.Drawing.Point
        ' Returns maximum X, Y coordinates

        tb.Location = New Point(x, y)
        lbl.Location = New Point(tb.Location.X + tb.Width + space_H, y - (lbl.Height - tb.Height) \ 2)

        ' Far corner is the label's right edge and the text box's bottom.
        Return New Point(lbl.Location.X + lbl.Width, y + tb.Height)

    End Function

    ''' <summary>
    ''' spaceV other than zero puts the label above (negative) or below (positive) the box, centred
    ''' across it; spaceV zero puts it left (negative spaceH) or right (positive), the gap being the
    ''' absolute value.
    ''' </summary>
    Friend Function ShowTextBox( _
                               ByVal tb As TextBox, _
                               ByVal lbl As Label, _
                               ByVal x As Integer, _
                               ByVal y As Integer, _
                               ByVal spaceH As Integer, _
                               ByVal spaceV As Integer _
    ) As System.Drawing.Point
        ' Returns maximum X, Y coordinates

        tb.Location = New Point(x, y)
        If spaceV <> 0 Then
            If spaceV < 0 Then
                ' Subtracting a negative spaceV leaves a gap of its size. Example: label 14 high
                ' and spaceV -4 put the label's top 18 above the box.
                y -= (lbl.Height - spaceV)
            Else
                y += (tb.Height + spaceV)
            End If
            lbl.Location = New Point(x - (lbl.Width - tb.Width) \ 2, y)
        Else
            If spaceH < 0 Then
                ' Left side: x moves back a label width, then adding the negative spaceH opens the
                ' gap. Example: x 100, label 50 wide, spaceH -5 put the label at 45, ending 5
                ' before the box.
                x -= lbl.Width
            Else
                x += tb.Width
            End If
            lbl.Location = New Point(x + spaceH, y - (lbl.Height - tb.Height) \ 2)
        End If
        ' Far corner covers both controls whichever side the label is on.
        Return New Point(Math.Max(lbl.Location.X + lbl.Width, tb.Location.X + tb.Width), Math.Max(lbl.Location.Y + lbl.Height, tb.Location.Y + tb.Height))

    End Function

    ''' <summary>
    ''' Same placement rules as the six-argument ShowTextBox, applied to a combo box.
    ''' </summary>
    Friend Function ShowComboBox( _
                                 ByVal cb As ComboBox, _
                                 ByVal lbl As Label, _
                                 ByVal x As Integer, _
                                 ByVal y As Integer, _
                                 ByVal spaceH As Integer, _
                                 ByVal spaceV As Integer _
    ) As System.Drawing.Point
        ' Returns maximum X, Y coordinates

        cb.Location = New Point(x, y)
        If spaceV <> 0 Then
            If spaceV < 0 Then
                y -= (lbl.Height - spaceV)
            Else
                y += (cb.Height + spaceV)
            End If
            lbl.Location = New Point(x - (lbl.Width - cb.Width) \ 2, y)
        Else
            If spaceH < 0 Then
                x -= lbl.Width
            Else
                x += cb.Width
            End If
            lbl.Location = New Point(x + spaceH, y - (lbl.Height - cb.Height) \ 2)
        End If
        Return New Point(Math.Max(lbl.Location.X + lbl.Width, cb.Location.X + cb.Width), Math.Max(lbl.Location.Y + lbl.Height, cb.Location.Y + cb.Height))

    End Function

    ''' <summary>
    ''' Same placement rules as ShowTextBox, with two changes: an untitled box is raised half a font
    ''' height, and a side label is centred on the box moved down a quarter font height.
    ''' </summary>
    Friend Function ShowGroupBox(ByRef gb As GroupBox, _
                                 ByRef lbl As Label, _
                                 ByVal x As Integer, _
                                 ByVal y As Integer, _
                                 ByVal spaceH As Integer, _
                                 ByVal spaceV As Integer, _
                                 ByVal fontheight As Integer
                                ) As System.Drawing.Point
        ' Returns maximum X, Y coordinates
        If gb.Text = "" Then y -= fontheight \ 2
        gb.Location = New Point(x, y)
        If lbl IsNot Nothing Then
            If spaceV <> 0 Then
                If spaceV < 0 Then
                    y -= (lbl.Height - spaceV)
                Else
                    y += (gb.Height + spaceV)
                End If
                lbl.Location = New Point(x - (lbl.Width - gb.Width) \ 2, y)
            Else
                If spaceH < 0 Then
                    x -= lbl.Width
                Else
                    x += gb.Width
                End If
                ' Example: box 80 high, label 14 high, font height 16: (14 - 80 - 8) \ 2 is -37,
                ' so the label top sits 37 below y.
                lbl.Location = New Point(x + spaceH, y - (lbl.Height - gb.Height - fontheight \ 2) \ 2)
            End If
            Return New Point(Math.Max(lbl.Location.X + lbl.Width, gb.Location.X + gb.Width), Math.Max(lbl.Location.Y + lbl.Height, gb.Location.Y + gb.Height))
        Else
            ' Without a label only the box's far corner is returned.
            Return New Point(gb.Location.X + gb.Width, gb.Location.Y + gb.Height)
        End If

    End Function

    ''' <summary>
    ''' Same placement rules as the six-argument ShowTextBox, applied to a NumericUpDown.
    ''' </summary>
    Friend Function ShowUpDown( _
                               ByRef ud As NumericUpDown, _
                               ByRef lbl As Label, _
                               ByVal x As Integer, _
                               ByVal y As Integer, _
                               ByVal spaceH As Integer, _
                               ByVal spaceV As Integer _
     ) As System.Drawing.Point
        ' Returns maximum X, Y coordinates

        ud.Location = New Point(x, y)
        If spaceV <> 0 Then
            If spaceV < 0 Then
                y -= (lbl.Height - spaceV)
            Else
                y += (ud.Height + spaceV)
            End If
            lbl.Location = New Point(x - (lbl.Width - ud.Width) \ 2, y)
        Else
            If spaceH < 0 Then
                x -= lbl.Width
            Else
                x += ud.Width
            End If
            lbl.Location = New Point(x + spaceH, y - (lbl.Height - ud.Height) \ 2)
        End If
        Return New Point(Math.Max(lbl.Location.X + lbl.Width, ud.Location.X + ud.Width), Math.Max(lbl.Location.Y + lbl.Height, ud.Location.Y + ud.Height))

    End Function

    ''' <summary>
    ''' Width becomes the measured caption plus two font heights; height is not touched, and Nothing
    ''' or an empty caption leaves the button as it is.
    ''' </summary>
    Friend Sub ResizeBtn(ByRef btn As Button, ByVal frm As Form)

        If Not btn Is Nothing AndAlso btn.Text <> "" Then
            Dim S As Graphics = frm.CreateGraphics
            Try
                btn.Width = CInt(S.MeasureString(btn.Text, frm.Font).Width) + frm.Font.Height * 2
            Finally
                If S IsNot Nothing Then S.Dispose()
            End Try
        End If
    End Sub

#End Region

#Region "ListView functions"

    ''' <summary>
    ''' Input lines starting with "%" open a group named by the rest of the line; other lines are
    ''' tab-separated cells matching aTitles. nColWidth and isNumeric are returned to the caller for
    ''' later calls to AdjustListviewColumns.
    ''' </summary>
    Friend Sub LoadListView(ByVal lv As ListView, _
                           ByVal aTitles As String(), _
                           ByVal listItems As List(Of String), _
                           ByRef nColWidth() As Integer, _
                           ByRef isNumeric() As Boolean _
    )
        lv.View = View.Details
        lv.HideSelection = False
        'Find main text size and main effects list size
        Dim graph As Graphics = lv.CreateGraphics

        ' ReDim replaces the caller's arrays, one entry per title, all zero or False.
        ReDim nColWidth(aTitles.Count - 1)
        ReDim isNumeric(aTitles.Count - 1)
        Dim nItem As Integer
        ' Clear removes existing items and columns, so the list is rebuilt from scratch.
        lv.Clear()
        For nItem = 0 To aTitles.Count - 1
            ' Each column starts as wide as its trimmed title.
            nColWidth(nItem) = CInt(graph.MeasureString(aTitles(nItem).Trim, lv.Font).Width)
        Next
        Dim segment As String
        Dim listItem As ListViewItem
        Dim nSize As Integer
        Dim nSegment As Integer
        Dim aItems_list() As String = {}
        For nItem = 0 To listItems.Count - 1
            If listItems(nItem).StartsWith("%") Then
                lv.Groups.Add(New ListViewGroup(listItems(nItem).Substring(1)))
            Else
                aItems_list = Split(listItems(nItem), vbTab)
                segment = aItems_list(0).Trim
                listItem = New ListViewItem(segment)
                ' The full text is kept in Tag because AdjustListviewColumns rebuilds the shown
                ' text from Tag when it shortens cells.
                listItem.SubItems(0).Tag = segment
                ' An item joins the group added most recently; items before any "%" line have no
                ' group.
                If lv.Groups.Count > 0 Then listItem.Group = lv.Groups(lv.Groups.Count - 1)
                nSize = CInt(graph.MeasureString(segment, lv.Font).Width)
                If nSize > nColWidth(0) Then nColWidth(0) = nSize
                ' Only as many cells as there are titles are read; extra fields are dropped and
                ' missing ones leave fewer sub-items.
                For nSegment = 1 To Math.Min(aTitles.Count, aItems_list.Count) - 1
                    segment = aItems_list(nSegment).Trim
                    nSize = CInt(graph.MeasureString(segment, lv.Font).Width)
                    If nSize > nColWidth(nSegment) Then nColWidth(nSegment) = nSize
                    ' A column counts as numeric once any cell holds a digit; the first column is
                    ' never marked.
                    If Regex.IsMatch(segment, "\d") Then isNumeric(nSegment) = True
                    listItem.SubItems.Add(segment)
                    listItem.SubItems(listItem.SubItems.Count - 1).Tag = segment
                Next
                ' The count before adding decides the colour, so items 2, 5, 8 and so on get
                ' ALT_BACK_COLOR.
                If lv.Items.Count Mod 3 = 2 Then listItem.BackColor = ALT_BACK_COLOR
                lv.Items.Add(listItem)
            End If
        Next
        ' With fewer than two input lines an empty row is added, with an empty Tag so
        ' AdjustListviewColumns can read it.
        If listItems.Count < 2 Then lv.Items.Add("").SubItems(0).Tag = ""
        For nItem = 0 To aTitles.Count - 1
            ' Columns are added with 10 extra pixels, then rebuilt at once by
            ' AdjustListviewColumns.
            lv.Columns.Add(aTitles(nItem).Trim, nColWidth(nItem) + 10, HorizontalAlignment.Left)
        Next

        AdjustListviewColumns(lv, nColWidth)

    End Sub

    ''' <summary>
    ''' Appends one tab-joined line per row to listItems, taken from each cell's shown Text;
    ''' existing items are kept and group headers are not written.
    ''' </summary>
    Friend Sub SaveListView(ByVal lv As ListView, _
                           ByVal listItems As List(Of String))
        Dim nItemMax As Integer = lv.Items.Count - 1
        Dim nItem As Integer
        Dim s As String
        Dim lvi As ListViewItem
        Dim nSegment As Integer
        Dim nSegmentMax As Integer
        'Reload items back from listview into Assembly list
        For nItem = 0 To nItemMax
            s = ""
            lvi = lv.Items(nItem)
            nSegmentMax = lvi.SubItems.Count - 1
            For nSegment = 0 To nSegmentMax
                s &= vbTab & lvi.SubItems(nSegment).Text
            Next
            ' Every row has at least one sub-item, so s begins with a tab, which Substring(1)
            ' drops.
            If s <> "" Then
                listItems.Add(s.Substring(1))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the columns so their widths share the list's width in proportion to nColWidth, then
    ''' shortens each cell's shown text from its Tag to fit, ending it with "...". nColWidth must
    ''' have no more entries than the list has columns, and every cell needs a Tag.
    ''' </summary>
    Friend Sub AdjustListviewColumns(ByVal lv As ListView, _
                                    ByVal nColWidth As Integer())
        'Resize columns -- Assumes first column is name extended with rest of sub-items

        If lv.Columns.Count > 0 Then
            ' Titles are copied before Columns.Clear, since the columns are recreated from them.
            Dim aTitles(lv.Columns.Count - 1) As String
            Dim nSpace As Integer = 0
            Dim nItem As Integer
            For nItem = 0 To nColWidth.Count - 1
                nSpace += nColWidth(nItem)
                aTitles(nItem) = lv.Columns(nItem).Text
            Next
            lv.Columns.Clear()
            ' With one column it simply spans the list width; with none nothing is added.
            If nColWidth.Count > 1 Then

                'Calculate additional space
                nSpace += lv.Margin.Left * nColWidth.Count * 2

                'Create a new Graphics object.
                Dim graph As Graphics = lv.CreateGraphics
                If lv.Items.Count > 0 Then
                    Dim ratio As Double = (lv.Width - 30) / nSpace
                    Dim nSubItem As Integer
                    Dim nRow As Integer
                    Dim s As String
                    For nSubItem = 0 To nColWidth.Count - 1
                        ' Each column grows, or shrinks, by its share of the leftover width; the
                        ' caller's array sees the new widths. Example: widths 100 and 50 with
                        ' Margin.Left 3 give nSpace 162; in a list 400 wide the leftover is 218,
                        ' so the columns become 100 + 135 = 235 and 50 + 67 = 117.
                        nColWidth(nSubItem) += CInt((lv.Width - nSpace - 20) * nColWidth(nSubItem) / nSpace)
                        For nRow = 0 To lv.Items.Count - 1
                            If nRow < lv.Items.Count Then
                                If nSubItem < lv.Items(nRow).SubItems.Count Then
                                    s = lv.Items(nRow).SubItems(nSubItem).Tag.ToString
                                    ' Characters are dropped from the end until the text fits,
                                    ' then "..." is appended when more than one character is left.
                                    If graph.MeasureString(s, lv.Font).Width > nColWidth(nSubItem) Then
                                        Do While graph.MeasureString(s, lv.Font).Width > nColWidth(nSubItem)
                                            ' Exit For here leaves the row loop, so when a cell
                                            ' shrinks to one character the rest of that column's
                                            ' rows keep their previous text.
                                            If s.Length <= 1 Then Exit For
                                            s = s.Substring(0, s.Length - 1)
                                        Loop
                                        If s.Length > 1 Then s &= "..."
                                    End If
                                    lv.Items(nRow).SubItems(nSubItem).Text = s
                                End If
                            Else
                                Exit For
                            End If
                        Next
                    Next
                End If
            ElseIf nColWidth.Count > 0 Then
                nColWidth(0) = lv.Width
            End If
            For nItem = 0 To nColWidth.Count - 1
                ' Final widths add twice the left margin.
                lv.Columns.Add(aTitles(nItem).Trim, nColWidth(nItem) + lv.Margin.Left * 2, HorizontalAlignment.Left)
            Next
        End If

    End Sub

#End Region

#Region "Validation functions"

    ''' <summary>
    ''' Checks a text box only while its form holds the focus, so nothing is checked or shown once
    ''' focus has gone to another window. The value must not be above nLT nor below nGT, equality
    ''' being allowed per flag, and zero may skip both checks. Returns True only when a message was
    ''' shown; nField changes only on success.
    ''' </summary>
    Friend Function ValidateNumericInput(ByVal tb As TextBox, _
                                         ByVal bBlankOnZero As Boolean, _
                                         ByVal k As Double, _
                                         ByRef nField As Double, _
                                         ByVal sField As String, _
                                         ByVal nLT As Double, _
                                         ByVal nGT As Double, _
                                         ByVal bLTEqualOK As Boolean, _
                                         ByVal bGTEqualOK As Boolean, _
                                         ByVal bZeroOK As Boolean, _
                                         ByVal sField_LT As String, _
                                         ByVal sField_GT As String, _
                                         ByVal sFormat As String) As Boolean
        Dim bFocus As Boolean
        Dim sMsg As String = ""
        Dim dTb As Double
        bFocus = tb.TopLevelControl.ContainsFocus
        If bFocus Then

            If IsNumeric(tb.Text) Or (tb.Text = "" And bBlankOnZero) Then
                ' The text is read in the system's number format, as IsNumeric accepted it. The
                ' stored value is the shown value times k. Example: k 1000 and "2.5" store 2500.
                ' Text that is not numeric counts as 0.
                dTb = If(tb.Text = "", 0, CDbl(tb.Text)) * k
                If bBlankOnZero And dTb = 0 Then tb.Text = ""
            Else
                dTb = 0
            End If
            ' Zero with bZeroOK skips the range checks; a non-numeric entry also counts as zero
            ' here.
            If dTb <> 0 Or Not bZeroOK Then
                ' Example: k 1, nLT 100 with bLTEqualOK True, and 150 entered: the message becomes
                ' "equal to or less than 100".
                If (dTb > nLT) Or (dTb = nLT And Not bLTEqualOK) Then
                    If sField_LT <> "" Or nLT <> 0 Then
                        If bLTEqualOK Then sMsg = "equal to or " & sMsg
                        sMsg &= "less than "
                        ' The limit shown is the named field when given, otherwise nLT divided by
                        ' k, back in shown units.
                        sMsg &= CType(IIf(sField_LT <> "", sField_LT, nLT / k), String)
                    ElseIf nLT = 0 Then
                        If bLTEqualOK Then sMsg = "0 or " & sMsg
                        ' A zero upper limit with no named field is phrased as a sign: "a negative
                        ' number", or "0 or a negative number" when equality is allowed.
                        sMsg &= "a negative number"
                    End If
                ElseIf (dTb < nGT) Or (dTb = nGT And Not bGTEqualOK) Then
                    If sField_GT <> "" Or nGT <> 0 Then
                        If bGTEqualOK Then sMsg = "equal to or " & sMsg
                        sMsg &= "greater than "
                        sMsg &= CType(IIf(sField_GT <> "", sField_GT, nGT / k), String)
                    ElseIf nGT = 0 Then
                        If bGTEqualOK Then sMsg = "0 or " & sMsg
                        ' Example: nGT 0, bGTEqualOK False, bZeroOK False and 0 entered: 0 is not
                        ' above nLT, equals nGT with equality not allowed, and gives "a positive
                        ' number".
                        sMsg &= "a positive number"
                    End If
                End If
            End If
            If sMsg = "" Then
                nField = dTb
                ' On success the scaled value is stored and the box reformatted in shown units
                ' with sFormat; a blank box stays blank.
                If tb.Text <> "" Then tb.Text = Format(dTb / k, sFormat)
            Else
                ' On failure nField keeps its old value and focus returns to the box.
                MsgBox(sField & " must be " & sMsg, MsgBoxStyle.Critical)
                tb.Focus()
            End If
        End If
        Return sMsg <> "" And bFocus
    End Function

    ''' <summary>
    ''' Applies only when the text holds a comma: periods are taken as group separators and removed,
    ''' then commas become periods. Example: "1.234,5" becomes "1234.5"; "12.5" is left alone.
    ''' </summary>
    Friend Sub PeriodAsDecimalSeparator(ByRef s As String)

        'Provides period as decimal separator in a single standard
        '   in case regional format is set with comma as decimal separator

        If s.IndexOf(",") >= 0 Then
            s = s.Replace(".", "")
            s = s.Replace(",", ".")
        End If

    End Sub

#End Region

#Region "Parameter string functions"

    ''' <summary>
    ''' Finds sKey, case-insensitive, followed by "=", a first value, ",", a second value and ";".
    ''' Example: "Size = 10, 20; Name=x;" with key "size" gives "10" and "20" and True. An
    ''' occurrence that does not fit is skipped and the search goes on in the rest of the text.
    ''' </summary>
    Friend Function StringParameters_Dual(ByVal Parameters As String, _
                                          ByVal sKey As String, _
                                          ByRef Param1 As String, _
                                          ByRef Param2 As String _
    ) As Boolean

        Param1 = ""
        Param2 = ""
        Dim nPos As Integer
        Dim n2 As Integer
        Do
            ' nPos doubles as the loop flag, so a later IndexOf of "," returning -1 also ends the
            ' search with False.
            nPos = Parameters.IndexOf(sKey, StringComparison.InvariantCultureIgnoreCase)
            If nPos >= 0 Then
                Parameters = Parameters.Substring(nPos + sKey.Length).Trim
                If Parameters.StartsWith("=") Then
                    nPos = Parameters.IndexOf(",")
                    n2 = Parameters.IndexOf(";")
                    ' The comma must come before the first semicolon; when it comes after, nPos
                    ' stays positive and the search continues.
                    If n2 > nPos And nPos >= 0 Then
                        Param1 = Parameters.Substring(1, nPos - 1).Trim
                        Param2 = Parameters.Substring(nPos + 1, n2 - nPos - 1).Trim
                        Exit Do
                    End If
                End If
            End If
        Loop While nPos >= 0

        Return nPos >= 0

    End Function

    ''' <summary>
    ''' Same search for "key=value;". Example: "Mode = fast; x=1;" with key "mode" gives "fast" and
    ''' True; with no ";" after an "=" the search stops and returns False.
    ''' </summary>
    Friend Function StringParameters_Single(ByVal Parameters As String, _
                                          ByVal sKey As String, _
                                          ByRef Param1 As String _
    ) As Boolean

        Param1 = ""
        Dim nPos As Integer
        Do
            nPos = Parameters.IndexOf(sKey, StringComparison.InvariantCultureIgnoreCase)
            If nPos >= 0 Then
                Parameters = Parameters.Substring(nPos + sKey.Length).Trim
                If Parameters.StartsWith("=") Then
                    nPos = Parameters.IndexOf(";")
                    If nPos >= 0 Then
                        Param1 = Parameters.Substring(1, nPos - 1).Trim
                        Exit Do
                    End If
                End If
            End If
        Loop While nPos >= 0

        Return nPos >= 0

    End Function

#End Region

#Region "Timer functions"

    Friend Sub MakeTimer(ByRef tmr As Timer, _
                        ByVal nInterval As Integer, _
                        ByVal p As EventHandler _
                        )
        ' Any timer already in the variable is stopped and disposed first, so only the new one
        ' ticks.
        If Not tmr Is Nothing Then ClearTimer(tmr)
        ' Assigned through ByRef, so the caller's variable holds the new running timer; nInterval
        ' is in milliseconds.
        tmr = New Timer()
        AddHandler tmr.Tick, p
        tmr.Interval = nInterval
        tmr.Start()
    End Sub

    Friend Sub ClearTimer(ByRef tmr As Timer)
        ' The colons make all three statements part of the single-line If, so a Nothing timer is
        ' left untouched; the caller's variable is cleared.
        If Not tmr Is Nothing Then tmr.Stop() : tmr.Dispose() : tmr = Nothing
    End Sub

#End Region

#Region "Date and time functions"

    ' Validate string as time 
    Friend Function ValidateUserEnteredTime(ByVal sTime As String, ByVal fReformat As Boolean) As String
        ' Accepts h:mm or h:mm:ss with one separator between fields and returns "" when invalid;
        ' with fReformat a valid time comes back as "hh:mm" with seconds dropped, otherwise as the
        ' trimmed text examined.
        Const sCharAllowed As String = "0123456789"
        Const sUnitAllowed As String = sCharAllowed & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

        Dim nPosn As Integer
        Dim nDigits As Integer
        Dim anDigit(2) As Integer
        Dim nSegment As Integer
        Dim bError As Boolean = False

        ' Only text after the last "/" is checked; prefixing "/" makes LastIndexOf at least 0 and
        ' shifts it by one, so it lands just past the slash in the original. Example: "x/9:45"
        ' gives "9:45"; text with no slash is kept whole.
        sTime = sTime.Substring(("/" & sTime).LastIndexOf("/")).Trim

        If sTime <> "" Then
            Dim nLenmax As Integer = sTime.Length
            nSegment = 0
            nPosn = 0
            Do While nPosn < nLenmax And nSegment <= 2
                nDigits = 0
                ' Reads at most two digits for the current field.
                Do While nDigits < 2 And nPosn + nDigits < nLenmax
                    If sCharAllowed.IndexOf(sTime(nPosn + nDigits)) = -1 Then
                        Exit Do
                    Else
                        nDigits += 1
                    End If
                Loop
                ' The hour may have one digit, later fields need exactly two. Example: "930" reads
                ' 93, then 0 alone, and fails.
                bError = nDigits = 0 Or (nSegment > 0 AndAlso nDigits = 1)
                If bError Then
                    Exit Do
                Else
                    Try
                        anDigit(nSegment) = Integer.Parse(sTime.Substring(nPosn, nDigits))
                    Catch ex As Exception
                        bError = True
                    End Try
                    nPosn += nDigits
                    ' Reaching the end here leaves nSegment one less than the number of fields
                    ' read. Example: "9:45" reads 9, skips ":", reads 45 and stops with nSegment
                    ' 1, giving 9:45, reformatted to "09:45".
                    If nPosn = nLenmax Then Exit Do
                    ' One separator that is not a digit or letter is skipped; a letter is not
                    ' skipped, so the next field finds no digits and fails.
                    If sUnitAllowed.IndexOf(sTime.Substring(nPosn, 1).ToUpper) = -1 Then nPosn += 1
                    nSegment += 1
                End If
            Loop
        End If
        ' Valid needs one or two separators passed, hour below 24, minutes and any seconds below
        ' 60. Example: "9" alone leaves nSegment 0 and fails; "1:02:03:04" reaches nSegment 3 and
        ' fails.
        If Not bError AndAlso nSegment > 0 AndAlso nSegment < 3 AndAlso anDigit(0) < 24 AndAlso anDigit(1) < 60 AndAlso (nSegment = 1 Or anDigit(2) < 60) Then
            'Valid time
            'Save final time
            If fReformat Then sTime = anDigit(0).ToString("00") & ":" & anDigit(1).ToString("00")
        Else
            sTime = ""
        End If
        Return sTime
    End Function

    ' Convert time string to numbers
    Friend Function TimeValue(ByVal sTime As String) As Integer
        Dim nPosn As Integer
        Dim nCount As Integer
        Dim nSegment As Integer
        Dim anTime(2) As Integer
        ' The colon must be at index 2, so a one-digit hour such as "9:45" returns -1.
        If sTime.Length >= 5 And sTime.IndexOf(":") = 2 Then
            nPosn = 0
            nSegment = 0
            For nSegment = 0 To 2
                ' Val reads the leading number of the rest and stops at the colon. Example:
                ' "08:15" gives 8, then 15.
                anTime(nSegment) = CInt(Val(sTime.Substring(nPosn)))
                nCount = sTime.Substring(nPosn).IndexOf(":")
                ' Stopping at the last field leaves nSegment as its index: 1 for hh:mm, 2 for
                ' hh:mm:ss.
                If nCount = -1 Then Exit For
                nPosn += nCount + 1
            Next
            ' Example: "23:59:45" rounds to minute 60, which rolls to hour 24 and wraps to 0,
            ' returning 0; "08:15" returns 495.
            If nSegment <= 2 AndAlso nSegment = 2 AndAlso anTime(2) > 30 Then
                'Treat seconds over 30 as a minute
                anTime(1) += 1  'Add minute
                If anTime(1) > 59 Then
                    anTime(1) = 0
                    anTime(0) += 1  'Add hour
                    If anTime(0) = 24 Then anTime(0) = 0    'Cycle at 24
                End If
            End If
            Return anTime(0) * 60 + anTime(1)
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Minutes outside 0 to 1439, including TimeValue's -1, are shown as "00:00". Example: 495
    ''' gives "08:15".
    ''' </summary>
    Public Function FormatTime(ByVal nTimeMin As Integer) As String
        If nTimeMin < 0 Or nTimeMin >= 60 * 24 Then nTimeMin = 0
        Return (nTimeMin \ 60).ToString("00") & ":" & (nTimeMin Mod 60).ToString("00")
    End Function

#End Region

#Region "String functions"

    ''' <summary>
    ''' Trims and capitalizes the first character and each character after a space or hyphen; other
    ''' letters keep their case, and Nothing gives "".
    ''' </summary>
    Friend Function Capitalize(ByVal s As String) As String
        Dim nPosn As Integer
        Dim nPos_Space As Integer
        Dim nPos_Hyphen As Integer

        If s IsNot Nothing Then

            'Trim spacing from before and after word(s)
            s = s.Trim

            'Is there a name to capitalize?
            If s <> "" Then

                'Capitalize first character of string
                s = s.Substring(0, 1).ToUpper & s.Substring(1)

                'Capitalize all words within string
                nPosn = 0 ' Start at first character of string
                Do
                    If nPosn >= s.Length - 1 Then Exit Do
                    ' The search stops before the last character, so a separator found always has
                    ' a character after it to capitalize.
                    nPos_Space = s.Substring(nPosn, s.Length - 1 - nPosn).IndexOf(" ")
                    nPos_Hyphen = s.Substring(nPosn, s.Length - 1 - nPosn).IndexOf("-")

                    If nPos_Space < 0 And nPos_Hyphen < 0 Then Exit Do 'Go to final character of string

                    'Find next space or hyphen, whichever is first, then capitalize that character
                    If nPos_Space < 0 Then
                        nPos_Space = nPos_Hyphen
                    ElseIf nPos_Hyphen > 0 And nPos_Hyphen < nPos_Space Then
                        nPos_Space = nPos_Hyphen
                    End If
                    nPos_Space += nPosn
                    ' Example: "mary-jane smith" becomes "Mary-Jane Smith": the hyphen at 4 comes
                    ' first, then the search from 6 finds the space at 9 and capitalizes index 10,
                    ' then no separator is left.
                    s = s.Substring(0, nPos_Space + 1) & s.Substring(nPos_Space + 1, 1).ToUpper & s.Substring(nPos_Space + 2)
                    nPosn = nPos_Space + 2
                Loop

            End If

        Else : s = ""

        End If

        Return s

    End Function

#End Region

#Region "Form in view function"

    ''' <summary>
    ''' Tests each screen's working-area size only, not its position: X must lie between 25 minus
    ''' the width and the area width plus the width minus 25, and Y likewise with heights. The loop
    ''' ends with i at -1 when no screen fits. Example: a 400-wide rectangle at X -300 passes the
    ''' left test since -300 &gt; -375.
    ''' </summary>
    Friend Function RectInView(ByVal rect As Rectangle) As Boolean
        'Check that at least 50% of screen is visible
        Dim i As Integer
        Dim screens() As Screen = Screen.AllScreens
        For i = screens.Count - 1 To 0 Step -1
            If (rect.X > 25 - rect.Width And rect.X < screens(i).WorkingArea.Width + rect.Width - 25) And _
               (rect.Y > 25 - rect.Height) And rect.Y < (screens(i).WorkingArea.Height + rect.Height - 25) Then Exit For
        Next
        Return i >= 0
    End Function


#End Region

#Region "Process call to Converter DXTtoImage"

    ''' <summary>
    ''' Runs only when the tool path ends with the expected executable name; otherwise the image
    ''' passed in is returned as it is. The result is also stored in image through ByRef.
    ''' </summary>
    Friend Function ConvertDXTtoImage(ByVal sPath_DXT As String, ByRef image As Bitmap, ByVal sPath_ImageTool As String) As Bitmap
        Dim p As New Process()
        Dim sResult As String = ""
        Dim s As String

        If sPath_ImageTool.EndsWith("ImageTool.exe", StringComparison.OrdinalIgnoreCase) Then
            ' The old bitmap is disposed before the output file is touched, since a Bitmap loaded
            ' from a file keeps that file open.
            If Not image Is Nothing Then image.Dispose() : image = Nothing
            s = Application.StartupPath & "\" & "ConvertDXTtoImage_32.bmp"
            Files_General_IO.DeleteFile(s, False)
            If sPath_DXT <> "" Then
                p.StartInfo.FileName = sPath_ImageTool
                ' Output path first, then flags, then the input path with any quote characters
                ' removed so the added quotes enclose it.
                p.StartInfo.Arguments = "-o """ & Application.StartupPath & "\" & "ConvertDXTtoImage_32.bmp" & """ -nobeep -nogui -32 -nomip """ & sPath_DXT.Replace("""", "") & """"
                p.StartInfo.UseShellExecute = False
                p.StartInfo.RedirectStandardOutput = True
                Try
                    p.Start()
                    ' Standard output is read to the end before WaitForExit, so the tool cannot
                    ' block on a full output pipe.
                    sResult = p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                    s = Application.StartupPath & "\" & "ConvertDXTtoImage_32.bmp"
                    If Files_General_IO.FileExists(s) Then image = New Bitmap(Application.StartupPath & "\" & "ConvertDXTtoImage_32.bmp")
                Catch ex As Exception
                    ' Any failure to start the tool or load the file yields Nothing.
                    image = Nothing
                Finally
                    p.Dispose()
                End Try
            Else
                ' An empty input path yields Nothing.
                image = Nothing
            End If
        End If
        Return image
    End Function
#End Region

#Region "Return object as an object - not as a reference to the original object"

    ' Performs a deep copy on an object. Requires class to have "serializable" option set in class editor.
    Friend Function DeepCopy(ByVal obj As Object) As Object
        Dim ms As New MemoryStream(1000)
        Dim f As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()

        f.Serialize(ms, obj)
        ' The stream is rewound so deserializing reads from the start.
        ms.Seek(0, SeekOrigin.Begin)
        obj = f.Deserialize(ms)
        ms.Close()

        Return obj

    End Function

#End Region

#Region "Class to sort strings as strings in ASCII order (case-insensitive)"

    'Used in list.sort(New AsciiCompare)
    Friend Class AsciiCompare : Implements IComparer(Of String)
        ''' <summary>
        ''' Ordinal comparison ignoring case, not culture order: "apple" and "APPLE" compare equal,
        ''' and Nothing sorts before any string.
        ''' </summary>
        Friend Function Compare(ByVal x As String, _
                 ByVal y As String) As Integer _
         Implements IComparer(Of String).Compare
            Return String.Compare(x, y, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

#End Region

#Region "Class to sort strings based on contained numeric value"

    'Used in list.sort(New NumericValueCompare)
    Friend Class NumericValueCompare : Implements IComparer(Of String)
        ''' <summary>
        ''' Val takes each string's leading number, with text that does not start with one counting
        ''' as 0. Example: "10 km" against "9" gives 1; "abc" against "xyz" gives 0.
        ''' </summary>
        Friend Function Compare(ByVal x As String, _
                 ByVal y As String) As Integer _
         Implements IComparer(Of String).Compare
            Return Math.Sign(Val(x) - Val(y))
        End Function
    End Class

#End Region

#Region "Class to perform an Alphanumeric compare of two strings"

    ' Note: Custom comparers should be used in conunction with generic collections only.
    ' Various non-generic collection data structures, such as Hashtable, SortedList and SortedDictionary, 
    ' rely on objects implementing IComparable or provide a constructor overload to accept an object that implements the 
    ' non-generic IComparer interface. 
    ' Generic collections do not rely on these methods and use unboxing when comparing objects thus preserving the type 
    ' safety inherent in generic types.  See .Net Framework Design Guidelines.

    Friend Class AlphanumCompare : Implements IComparer(Of String)

        '/// <summary>
        '/// Defines the values for the two types of chunks.
        '/// </summary>
        Private Enum ChunkType
            Alphanumeric
            Numeric
        End Enum


        '/// <summary>
        '/// Returns true if two characters are both numeric or non-numeric.
        '/// </summary>
        '/// <param name="ch"></param>
        '/// <param name="otherCh"></param>
        '/// <returns></returns>
        Private Function InChunk(ByVal ch As Char, ByVal otherCh As Char) As Boolean
            ' True when ch is of the same kind, digit or not, as otherCh, which is the first
            ' character of the chunk being built.
            Dim ct As ChunkType = ChunkType.Alphanumeric

            If [Char].IsDigit(otherCh) Then
                ct = ChunkType.Numeric
            End If

            If ((ct = ChunkType.Alphanumeric) AndAlso ([Char].IsDigit(ch))) OrElse ((ct = ChunkType.Numeric) AndAlso (Not [Char].IsDigit(ch))) Then
                Return False
            End If

            Return True
        End Function

        '/// <summary>
        '/// Compares two strings by comparing an alphabetical character with an 
        '/// alphabetical character, a numeric character with a numeric character, 
        '/// or a punctuation mark with a punctuation mark, then moving to the 
        '/// next character.
        '/// </summary>
        '/// <param name="x"></param>
        '/// <param name="y"></param>
        '/// <returns></returns>

        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare

            ' Splits both strings into runs of digits or non-digits and compares them pairwise:
            ' two digit runs by integer value, anything else with String.CompareTo, which uses the
            ' current culture. Example: "file9" and "file10" tie on "file", then 9 < 10 gives -1,
            ' so "file9" sorts first.
            Dim x_str As String = x
            Dim y_str As String = y

            ' If either string is Nothing the two count as equal.
            If x_str Is Nothing OrElse y_str Is Nothing Then
                Return 0
            End If

            Dim nPosX As Integer = 0
            Dim nNumX As Integer = 0
            Dim nPosY As Integer = 0
            Dim nNumY As Integer = 0

            Do While nPosX < x_str.Length OrElse nPosY < y_str.Length

                ' A string that runs out first, with all chunks so far equal, sorts first.
                If nPosX >= x_str.Length Then
                    Return -1
                End If

                If nPosY >= y_str.Length Then
                    Return 1
                End If

                Dim chX As Char = x_str(nPosX)
                Dim chY As Char = y_str(nPosY)

                Dim sblX As New System.Text.StringBuilder()
                Dim sblY As New System.Text.StringBuilder()

                ' The first character is always taken, then more are added while the next
                ' character is of the same kind; sblX.Length = 0 can never hold after the first
                ' Append.
                Do
                    sblX.Append(chX)
                    nPosX += 1
                    If nPosX < x_str.Length Then
                        chX = x_str(nPosX)
                    End If
                Loop While nPosX < x_str.Length AndAlso (sblX.Length = 0 OrElse Me.InChunk(chX, sblX(0)))

                Do
                    sblY.Append(chY)
                    nPosY += 1
                    If nPosY < y_str.Length Then
                        chY = y_str(nPosY)
                    End If
                Loop While nPosY < y_str.Length AndAlso (sblY.Length = 0 OrElse Me.InChunk(chY, sblY(0)))

                Dim strChunkX As String = sblX.ToString()
                Dim strChunkY As String = sblY.ToString()

                Dim result As Integer = 0
                ' A digit run against a non-digit run falls to the text comparison.
                If [Char].IsDigit(strChunkX(0)) AndAlso [Char].IsDigit(strChunkY(0)) Then

                    ' Digit runs are parsed as Int32, so "007" and "7" are equal here and the
                    ' comparison moves on.
                    nNumX = Convert.ToInt32(strChunkX.ToString())
                    nNumY = Convert.ToInt32(strChunkY.ToString())

                    If nNumX < nNumY Then
                        result = -1
                    End If

                    If nNumX > nNumY Then
                        result = 1
                    End If

                Else
                    result = strChunkX.ToString().CompareTo(strChunkY.ToString())
                End If


                ' The first unequal pair of chunks decides; equal runs move on to the next pair.
                If Not result = 0 Then
                    Return result
                End If

            Loop

            ' Both strings ended together with all chunks equal.
            Return 0


        End Function

    End Class

#End Region

End Module
