' A UserControl that wraps a RichTextBox (rtf1), colours markup-style text, and keeps its own
' snapshot-based undo/redo. Colouring always goes through colorhtml, which hands plain text plus a
' font to d4codeEditClass and puts the returned RTF back into the box. Color_All recolours the
' whole document. KeyUp and Refresh4Paste recolour only the span around the caret: either the
' whole <!-- --> comment, or the run between the nearest tag brackets. Undo state lives in stack,
' stackIndex, stackTop, HasAddNewKey, FirstKey and TextHasChanged, which KeyDown, doPaste,
' OpenFile, SaveFile, Undo and Redo all read and write. The constructor runs an evaluation-period
' check against a registry value before InitializeComponent.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Microsoft.Win32
Imports d4codeEditInterface

Public Class ScEditOcx

    ''' <summary>
    ''' Days of evaluation left, set by the constructor and shown when rtf1 is disposed; it stays 0
    ''' if the constructor leaves through an expiry branch.
    ''' </summary>
    Dim haveDay As Integer = 0
    ''' <summary>
    ''' One Random instance shared by the constructor and rdm, so successive calls give different
    ''' digits.
    ''' </summary>
    Dim r As System.Random = New System.Random

    Public Event theMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event theMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event SelectionChange()
    Public Event TextChange()
    Public Event MouseClick()
    Public Event OnContextMenu(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event DataStackOut()
    Public Event DataStackIn()
    ''' <summary>
    ''' Empty means no explicit font name has been set, and theFontName falls back to
    ''' rtf1.Font.Name.
    ''' </summary>
    Dim rtfFontName As String = ""
    ''' <summary>
    ''' Point size used whenever a Font is rebuilt and whenever text is recoloured; theFontSize
    ''' returns this same field.
    ''' </summary>
    Dim rtfFontSize As Single = 18
    ''' <summary>
    ''' Used only by curCol with EM_LINEINDEX, which returns the character index of the first
    ''' character of a given zero-based line.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As System.IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
    Private Const EM_LINEINDEX As Integer = &HBB
    ''' <summary>
    ''' Set by every TextChanged and consumed only by the Ctrl+V branch of KeyUp, so a Ctrl+V that
    ''' changed nothing skips the paste recolouring.
    ''' </summary>
    Private JustTextChanged As Boolean = False
    ''' <summary>
    ''' False right after a load, a save or an undo back to the baseline; while it is False, the
    ''' next KeyDown pushes a baseline snapshot.
    ''' </summary>
    Public TextHasChanged As Boolean = False
    ''' <summary>
    ''' Freezes painting of one window while its RTF is rewritten; calling it with 0 unlocks again,
    ''' so each lock must be followed by an unlock.
    ''' </summary>
    Private Declare Function LockWindowUpdate Lib "user32" (ByVal hWnd As Integer) As Integer

    ''' <summary>
    ''' Reads a stored value and takes one of three paths: absent, the fixed expired marker, or a
    ''' date stamp. The expired paths return before InitializeComponent is reached.
    ''' </summary>
    Sub New()
        MyBase.New()

        Dim obj As Object
        Dim Reg As RegistryKey = Registry.LocalMachine
        obj = Reg.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate").GetValue("NetID", Nothing)
        ' First run: build a stamp from today's date with random filler and grant the full 30
        ' days.
        If obj = Nothing Then
            Dim y As String = System.DateTime.Now.Year.ToString
            Dim m As String = System.DateTime.Now.Month.ToString
            Dim d As String = System.DateTime.Now.Day.ToString
            ' Uses the last two year digits with every '0' written as 'e'. For example, "24"
            ' becomes "2", then a random digit, then "4".
            y = y.Substring(y.Length - 2).Replace("0", "e")
            y = y.Substring(0, 1) & r.Next(0, 9).ToString & y.Substring(1, 1)

            ' Month and day are padded to two digits before the same 'e' substitution. For
            ' example, day 7 becomes "e7", then "e" + three random digits + "7".
            If m.Length < 2 Then m = "0" & m
            m = m.Substring(m.Length - 2).Replace("0", "e")
            m = m.Substring(0, 1) & r.Next(0, 9).ToString & r.Next(0, 9).ToString & m.Substring(1, 1)

            If d.Length < 2 Then d = "0" & d
            d = d.Substring(d.Length - 2).Replace("0", "e")
            d = d.Substring(0, 1) & r.Next(0, 9).ToString & r.Next(0, 9).ToString & r.Next(0, 9).ToString & d.Substring(1, 1)
            Reg.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate").SetValue("NetID", y & rdm() & m & rdm() & d & rdm() & rdm() & rdm() & rdm())
            haveDay = 30

        ElseIf CStr(obj) = "e15ge349k143265tnk" Then '过期的只能返回30
            MsgBox("This CodeEdit control is evaluation version just for 30 days period!" & vbCrLf & _
           "You can get authorization version for low price,to buy it or learn more please visit:" & vbCrLf & "http://www.vendor-site.example" & vbCrLf & _
           "http://www.vendor-net.example" & vbCrLf & "All Rights Reserved", vbInformation + vbOKOnly)
            Dim Str As String = "please don't crack this control,if you want authorization version please tell me!thanks"
            Dim f As New htmldig
            f.ShowDialog()
            Process.Start("http://www.vendor-net.example")
            Exit Sub

        Else '未过期，返回剩余天数

            ' Reads the real digits back from the layout written above: year at indexes 0 and 2,
            ' month at 4 and 7, day at 9 and 13. The random filler sits in between. 'e' is turned
            ' back to '0' and the result is parsed as 20yy-mm-dd.
            Dim X As String = CStr(obj)
            Dim ArRnd() As Char
            ArRnd = X.ToCharArray()

            Dim timer As Long = Date.Now.Ticks

            Dim dstr As String = "20" & ArRnd(0) & ArRnd(2) & "-" & ArRnd(4) & ArRnd(7) & "-" & ArRnd(9) & ArRnd(13)

            Dim pdate As Date = Date.Parse(dstr.Replace("e", "0"))
            Dim elapsed As New System.TimeSpan(timer - pdate.Ticks)
            Dim tm As TimeSpan = elapsed
            ' Convert.ToInt32 rounds the day count. A stamp more than 30 days old, or one lying in
            ' the future (for example, a clock set back), writes the expired marker and shows the
            ' notice.
            If Convert.ToInt32(tm.TotalDays) > 30 Or Convert.ToInt32(tm.TotalDays) < 0 Then
                Reg.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate").SetValue("NetID", "e15ge349k143265tnk")
                MsgBox("This CodeEdit control is evaluation version just for 30 days period!" & vbCrLf & _
                "You can get authorization version for low price,to buy it or learn more please visit:" & vbCrLf & "http://www.vendor-site.example" & vbCrLf & _
                "http://www.vendor-net.example" & vbCrLf & "All Rights Reserved", vbInformation + vbOKOnly)
                Dim Str As String = "please don't crack this control,if you want authorization version please tell me!thanks"
                Dim f As New htmldig
                f.ShowDialog()
                Process.Start("http://www.vendor-net.example")
                Exit Sub
            End If
            ' For example, 12.4 elapsed days round to 12, which leaves 18.
            haveDay = 30 - Convert.ToInt32(tm.TotalDays)
        End If
        obj = "please don't crack this control,if you want authorization version please tell me!thanks"

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Returns one random character. r.Next(1, 36) &gt; 10 picks a lowercase letter 25 times in 35.
    ''' Upper bounds of Next are exclusive, so letters run 'a' to 'y' and digits 0 to 8. DoEvents
    ''' pumps pending window messages on each call.
    ''' </summary>
    Private Function rdm() As String
        Application.DoEvents()
        rdm = "v"
        If r.Next(1, 36) > 10 Then
            rdm = Convert.ToChar(r.Next(97, 122)).ToString
        Else
            rdm = r.Next(0, 9).ToString
        End If
    End Function
    ''' <summary>
    ''' Shows the remaining-days notice when the inner text box is disposed.
    ''' </summary>
    Private Sub rtf1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtf1.Disposed
        MsgBox("This CodeEdit control is evaluation version just for 30 days period!" & vbCrLf & _
           "Has just left  " & haveDay.ToString & " days to free use!" & vbCrLf & _
        "You can get authorization version for low price,to buy it or learn more please visit:" & vbCrLf & "http://www.vendor-site.example" & vbCrLf & _
        "http://www.vendor-net.example" & vbCrLf & "All Rights Reserved", vbInformation + vbOKOnly)
    End Sub
    ''' <summary>
    ''' Undo stack: each element of stack is a String(2) holding the text and the caret position
    ''' as a string. stackIndex is the index of the current entry and stackTop the highest entry
    ''' Redo can reach; -1 means empty.
    ''' </summary>
    Dim stack() As Object = New Object(-1) {}
    ''' <summary>
    ''' Longs indexing an Object array; both start at -1 for an empty history.
    ''' </summary>
    Dim stackIndex As Long = -1, stackTop As Long = -1
    ''' <summary>
    ''' True while keystrokes have changed the text since the last snapshot. It makes CanUndo true
    ''' even when only the baseline entry exists.
    ''' </summary>
    Dim HasAddNewKey As Boolean = False
    ''' <summary>
    ''' True only while a baseline snapshot is being pushed, and after Undo returns to the baseline.
    ''' </summary>
    Dim FirstKey As Boolean = False

    ''' <summary>
    ''' Pushes a {text, caret} entry just above stackIndex and sets stackTop = stackIndex, so any
    ''' redo entries above the old stackIndex are dropped. From an empty stack (stackIndex = -1) the
    ''' entry lands at index 0 and stack is resized to two slots. HasAddNewKey takes FirstKey, so
    ''' only the baseline push made on a first keystroke leaves pending typing marked.
    ''' </summary>
    Private Sub AddData2Stack(ByVal InText As String, ByVal InPos As Integer)
        ' ReDim to stackIndex + 1 gives stackIndex + 2 slots, one spare. Old entries above the new
        ' index remain in the array, but stackTop hides them from Redo.
        stackIndex += 1
        ReDim Preserve stack(stackIndex + 1)
        ' Dim entry(2) makes three slots (0 to 2); only 0 and 1 are filled.
        Dim entry(2) As String
        entry(0) = InText
        entry(1) = InPos.ToString()
        stack(stackIndex) = entry
        stackTop = stackIndex
        HasAddNewKey = FirstKey
        RaiseEvent DataStackIn()
    End Sub
    Private Sub ScEditOcx_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Keeps rtf1 filling the whole control; On Error Resume Next lets a failing assignment skip to
    ''' the next one.
    ''' </summary>
    Private Sub ScEditOcx_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        On Error Resume Next
        rtf1.Left = 0
        rtf1.Top = 0
        rtf1.Width = Me.Width
        rtf1.Height = Me.Height
    End Sub
    ''' <summary>
    ''' Exposes the inner RichTextBox so a host can reach members not wrapped here.
    ''' </summary>
    Public ReadOnly Property getRichTextBox() As System.Windows.Forms.RichTextBox
        Get
            Return Me.rtf1
        End Get
    End Property
    ''' <summary>
    ''' Setting Text raises TextChanged, so TextHasChanged is cleared only after loading and
    ''' colouring. stackIndex and stackTop are reset, but stack keeps its old entries until they are
    ''' overwritten.
    ''' </summary>
    Public Sub OpenFile(ByRef strFileName As String)
        Dim objReader As System.IO.StreamReader
        ' File.OpenText reads the file as UTF-8.
        objReader = System.IO.File.OpenText(strFileName)
        rtf1.Text = objReader.ReadToEnd()
        ' Colouring replaces the plain text just loaded with the RTF from colorhtml.
        Color_All()
        objReader.Close()
        TextHasChanged = False
        FirstKey = False
        HasAddNewKey = False
        stackIndex = -1
        stackTop = -1

    End Sub
    ''' <summary>
    ''' Writes plain text only, so the colours are not saved. Clearing TextHasChanged makes the next
    ''' key push a new baseline.
    ''' </summary>
    Public Sub SaveFile(ByRef strFileName As String)
        rtf1.SaveFile(strFileName, RichTextBoxStreamType.PlainText)
        TextHasChanged = False

    End Sub
    ''' <summary>
    ''' Replaces the whole document's RTF. The lock avoids showing intermediate repaints.
    ''' </summary>
    Public Sub Color_All()
        LockWindowUpdate(rtf1.Handle.ToInt32)
        rtf1.Rtf = colorhtml(rtf1.Text, theFontName, rtfFontSize)
        rtf1.Focus()
        LockWindowUpdate(0)
    End Sub
    ''' <summary>
    ''' Recolours only the current selection, with the selection as the input text.
    ''' </summary>
    Public Sub Color_Select()
        LockWindowUpdate(rtf1.Handle.ToInt32)
        rtf1.SelectedRtf = colorhtml(rtf1.SelectedText, theFontName, theFontSize)
        rtf1.Focus()
        LockWindowUpdate(0)
    End Sub
    ''' <summary>
    ''' A new d4codeEditClass is created per call. The result is returned as Object and assigned to
    ''' Rtf or SelectedRtf by the callers.
    ''' </summary>
    Public Function colorhtml(ByVal htmltext As String, ByVal fontname As String, ByVal fontsize As Single) As Object
        colorhtml = New d4codeEditClass().initinterface(htmltext, fontname, fontsize)
    End Function

    Private Sub rtf1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtf1.TextChanged
        TextHasChanged = True
        JustTextChanged = True
        RaiseEvent TextChange() '文本变化
    End Sub
    Private Sub rtf1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtf1.SelectionChanged
        RaiseEvent SelectionChange()
    End Sub
    ''' <summary>
    ''' Saves the caret and selection in m and len, recolours a span, then restores them. Ctrl+V
    ''' with a text change is handed to Refresh4Paste instead.
    ''' </summary>
    Private Sub rtf1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles rtf1.KeyUp
        On Error Resume Next
        If e.KeyData = (Keys.Control + Keys.V) And JustTextChanged Then
            LockWindowUpdate(rtf1.Handle.ToInt32)
            Refresh4Paste()
            LockWindowUpdate(0)
            JustTextChanged = False '只处理一个按键周期
            Exit Sub
        End If

        LockWindowUpdate(rtf1.Handle.ToInt32)
        Dim m As Integer = rtf1.SelectionStart
        Dim len As Integer = rtf1.SelectionLength

        '>>>>>>>>>>>>>>注释判断，如果光标位于注释开始和结束标记之内，则将整个注释重色彩化<<<<<<<<<<<<<<<<<<<
        Dim h As Long, aa As Long, startA As Long, endA As Long, startB As Long, endB As Long

        ' endA = caret + 3 lets InStrRev find a "<!--" whose '<' is the character just typed. For
        ' example, caret at 10 gives endA 13, so "<!--" at 1-based 10 to 13 matches.
        If rtf1.SelectionStart >= 1 Then
            If rtf1.Text.Length - rtf1.SelectionStart > 3 Then
                endA = rtf1.SelectionStart + 3

            Else
                endA = rtf1.Text.Length
            End If
            startA = InStrRev(rtf1.Text, "<!--", endA, CompareMethod.Text) '查找最后一个左括号位置
            If startA >= 1 And rtf1.SelectionStart > 1 Then '有左括号，光标非位于文档开头
                ' Looks for the last "-->" that ends before the character just left of the caret.
                endB = InStrRev(rtf1.Text, "-->", rtf1.SelectionStart - 1, CompareMethod.Text) '从最后一个右括号查起
                If endB < 1 Or endB < startA - 3 Then '如果文档没有右括号或者上面的右括号位于左括号之前，那么光标一定位于注释内

                    ' Starting 4 characters before the caret also finds a "-->" that the caret is
                    ' in the middle of.
                    startB = IIf(rtf1.SelectionStart > 4, rtf1.SelectionStart - 4, 1)
                    h = InStr(startB, rtf1.Text, "-->", CompareMethod.Text) '查找后面的右括号


                    If h > 0 Then '有右括号
                        ' Selects from the '<' of "<!--" through the '>' of "-->". For example,
                        ' startA 5 and h 20 give start 4 and length 18, covering 1-based 5 to 22.
                        rtf1.SelectionStart = startA - 1
                        rtf1.SelectionLength = h - startA + 3
                        rtf1.SelectedRtf = colorhtml(rtf1.SelectedText, theFontName, theFontSize)


                        If m < 0 Then m = 0

                        rtf1.SelectionStart = m
                        If len < 0 Then len = 0
                        rtf1.SelectionLength = len
                        LockWindowUpdate(0)
                        Exit Sub
                    End If
                End If
            End If
        End If


        ' Otherwise, recolours the run around the caret. aa is its 1-based start and h its length,
        ' both bounded by the nearest '<' or '>' characters.
        If rtf1.SelectionStart = 0 Then
            aa = 0 '如果光标位于最前面，那么起始位置就设定为第一个字符
            startA = InStr(1, rtf1.Text, "<", CompareMethod.Text) '查找第一个左括号位置
            startB = InStr(1, rtf1.Text, ">", CompareMethod.Text) '查找第一个右括号位置
            If startA > 0 And startA <= startB Then  '如果有左括号且左括号比右括号先出现
                h = startA - aa
            Else
                h = startB - aa + 1
            End If
        Else
            If rtf1.SelectionStart = 1 Then
                aa = 1 '如果是第二个字符，那么起始位置就是第一个字符
            Else
                ' Starts just after the last '>' before the caret, unless a later '<' exists, in
                ' which case it starts at that '<'. For example, in "<b>hi</b>" with the caret
                ' after 'h' (SelectionStart 4), '<' is at 1 and '>' at 3, so aa = 4.
                startA = InStrRev(rtf1.Text, "<", rtf1.SelectionStart - 1, CompareMethod.Text) '查找光标位置之前的最后一个左括号位置
                startB = InStrRev(rtf1.Text, ">", rtf1.SelectionStart - 1, CompareMethod.Text) '查找光标位置之前的最后一个右括号位置
                If startB > 0 And startB >= startA Then '有右括号而且右括号位置不小于左括号
                    aa = startB + 1 '起始位置为右括号的位置
                Else
                    aa = startA
                End If
            End If

            If aa < 1 Then aa = 1

            ' Ends before the next '<' if it comes first, otherwise through the next '>',
            ' otherwise at the end of the text. Continuing the example, '<' at 6 and '>' at 8 give
            ' h = 6 - 4 = 2, so "hi" is recoloured.
            startA = InStr(rtf1.SelectionStart + 1, rtf1.Text, "<", CompareMethod.Text) '查找光标位置之后的第一个左括号位置
            startB = InStr(rtf1.SelectionStart + 1, rtf1.Text, ">", CompareMethod.Text) '查找光标位置之后的第一个右括号位置
            If startA > 0 And startA <= startB Then  '如果有左括号且左括号比右括号先出现
                h = startA - aa '那么长度就是从起始位置到左括号位置
            ElseIf startB <= 0 Then  '如果没有右括号那么长度就是起始位置到文档结尾
                h = rtf1.Text.Length - aa + 1
            Else '否则长度就是起始位置到右括号位置
                h = startB - aa + 1
            End If
        End If
        If aa < 1 Then aa = 1
        ' SelectionStart is zero-based while aa is 1-based, hence the - 1.
        rtf1.SelectionStart = aa - 1
        If h < 0 Then h = 0
        rtf1.SelectionLength = h
        rtf1.SelectedRtf = colorhtml(rtf1.SelectedText, theFontName, theFontSize)
        If m < 0 Then m = 0

        rtf1.SelectionStart = m
        If len < 0 Then len = 0
        rtf1.SelectionLength = len
        LockWindowUpdate(0)
    End Sub
    ''' <summary>
    ''' Same span logic as KeyUp, but measured from where the pasted text begins: the caret minus
    ''' the clipboard text length. Only the comment path unlocks painting itself; the callers KeyUp
    ''' and doPaste unlock after the main path.
    ''' </summary>
    Public Sub Refresh4Paste()
        On Error Resume Next
        Dim data As IDataObject = Clipboard.GetDataObject()
        Dim aa As Long, startA As Long, startB As Long, h As Long
        Dim strPasted As String
        ' Without text on the clipboard, nothing is recoloured.
        If data.GetDataPresent(DataFormats.Text) Then strPasted = data.GetData(DataFormats.Text) Else Exit Sub
        Dim m As Integer = rtf1.SelectionStart
        Dim len As Integer = rtf1.SelectionLength
        Dim lenPasted As Integer = strPasted.Length

        ' The comment check runs only when the paste began at least one character into the text.
        If rtf1.SelectionStart - lenPasted >= 1 Then
            '>>>>>>>>>>>>>>注释判断，如果光标位于注释开始和结束标记之内，则将整个注释重色彩化<<<<<<<<<<<<<<<<<<<
            Dim startC As Long, endC As Long, startD As Long, endD As Long
            If rtf1.Text.Length - rtf1.SelectionStart + lenPasted > 3 Then
                endC = rtf1.SelectionStart - lenPasted + 3

            Else
                endC = rtf1.Text.Length
            End If
            startC = InStrRev(rtf1.Text, "<!--", endC, CompareMethod.Text) '查找最后一个左括号位置
            If startC >= 1 And rtf1.SelectionStart - lenPasted > 1 Then '有左括号，光标非位于文档开头
                endD = InStrRev(rtf1.Text, "-->", rtf1.SelectionStart - 1 - lenPasted, CompareMethod.Text) '从最后一个右括号查起
                If endD < 1 Or endD < startC - 3 Then '如果文档没有右括号或者上面的右括号位于左括号之前，那么光标一定位于注释内
                    Dim startX As Long
                    startX = IIf(rtf1.SelectionStart > 4, rtf1.SelectionStart - 4, 1)

                    Dim j As Long = InStr(startX, rtf1.Text, "-->", CompareMethod.Text) '查找后面的右括号
                    If j > 0 Then
                        rtf1.SelectionStart = startC - 1
                        rtf1.SelectionLength = j - startC + 3
                        rtf1.SelectedRtf = colorhtml(rtf1.SelectedText, theFontName, theFontSize)
                        If m < 0 Then m = 0
                        rtf1.SelectionStart = m
                        If len < 0 Then len = 0
                        rtf1.SelectionLength = len
                        LockWindowUpdate(0)
                        Exit Sub
                    End If
                End If
            End If

        End If

        ' The start boundary is searched for before the paste point, so the span begins at the tag
        ' edge left of the pasted text.
        If rtf1.SelectionStart - lenPasted <= 0 Then
            aa = 0
        Else
            If rtf1.SelectionStart - lenPasted = 1 Then
                aa = 1
            Else
                startA = InStrRev(rtf1.Text, "<", rtf1.SelectionStart - 1 - lenPasted, CompareMethod.Text)
                startB = InStrRev(rtf1.Text, ">", rtf1.SelectionStart - 1 - lenPasted, CompareMethod.Text)

                If startB > 0 And startB >= startA Then
                    aa = startB + 1
                Else
                    aa = startA
                End If
            End If
        End If
        ' A paste at the start of the text also runs to the first tag boundary after the caret.
        If aa < 1 Then aa = 1
        ' The end boundary is searched for from the caret, which sits after the pasted text, so
        ' the span covers all pasted text plus the partial tags at both ends.
        startA = InStr(rtf1.SelectionStart + 1, rtf1.Text, "<", CompareMethod.Text)
        startB = InStr(rtf1.SelectionStart + 1, rtf1.Text, ">", CompareMethod.Text)
        If startA > 0 And startA <= startB Then
            h = startA - aa
        ElseIf startB <= 0 Then
            h = rtf1.Text.Length - aa + 1
        Else
            h = startB - aa + 1
        End If
        rtf1.SelectionStart = aa - 1
        If h < 0 Then h = 0
        rtf1.SelectionLength = h
        rtf1.SelectedRtf = colorhtml(rtf1.SelectedText, theFontName, theFontSize)
        If m < 0 Then m = 0
        rtf1.SelectionStart = m
        If len < 0 Then len = 0
        rtf1.SelectionLength = len

    End Sub

    ''' <summary>
    ''' Records the press position in rtf1 client coordinates for theNowPointX and theNowPointY.
    ''' </summary>
    Private Sub rtf1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles rtf1.MouseDown
        NowPointX = e.X
        NowPointY = e.Y
        RaiseEvent theMouseDown(sender, e)
    End Sub

    Private Sub rtf1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles rtf1.MouseUp


        ' A right-button release raises OnContextMenu first, then theMouseUp like any other
        ' button.
        If e.Button = MouseButtons.Right Then
            RaiseEvent OnContextMenu(sender, e) '菜单激活
        End If

        RaiseEvent theMouseUp(sender, e)  '鼠标按键释放
    End Sub

    Public Property BgColor() As System.Drawing.Color
        Get
            Return Me.rtf1.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Me.rtf1.BackColor = Value
        End Set
    End Property

    Public ReadOnly Property canCopy() As Boolean
        Get
            If rtf1.SelectionLength > 0 Then Return True Else Return False
        End Get
    End Property

    Public ReadOnly Property canDelete() As Boolean
        Get
            If rtf1.SelectionLength > 0 Then Return True Else Return False
        End Get
    End Property

    ''' <summary>
    ''' True when the clipboard holds data that rtf1 can paste as plain text.
    ''' </summary>
    Public ReadOnly Property canPaste() As Boolean
        Get
            Return Me.rtf1.CanPaste(DataFormats.GetFormat(DataFormats.Text))
        End Get
    End Property
    Public ReadOnly Property CanUndo() As Boolean
        Get
            ' stackIndex > 0 rather than stackIndex >= 0 because entry 0 is the baseline and has
            ' nothing below it.
            Return HasAddNewKey Or stackIndex > 0
        End Get
    End Property
    ''' <summary>
    ''' Entries above stackIndex up to stackTop are the redo history; a new push sets stackTop back
    ''' to stackIndex.
    ''' </summary>
    Public ReadOnly Property CanRedo() As Boolean
        Get
            Return stackIndex < stackTop
        End Get
    End Property
    ''' <summary>
    ''' Restores the snapshot at stackIndex, recolours it, and puts the caret back at its stored
    ''' position. The string-to-integer conversion is implicit. Setting Text raises TextChanged, so
    ''' TextHasChanged ends up True unless the caller clears it.
    ''' </summary>
    Private Sub GetData2Stack()
        LockWindowUpdate(rtf1.Handle.ToInt32)
        rtf1.Text = stack(stackIndex)(0)
        rtf1.Rtf = colorhtml(rtf1.Text, theFontName, rtfFontSize)
        rtf1.Focus()
        rtf1.SelectionStart = stack(stackIndex)(1)
        LockWindowUpdate(0)
        RaiseEvent DataStackOut()
    End Sub

    ''' <summary>
    ''' When typing is pending, the current text is pushed first so Redo can return to it. Example:
    ''' baseline at stackIndex = 0, type "abc", Undo pushes to stackIndex = stackTop = 1, steps back
    ''' to 0 and restores the baseline; CanRedo is then True because 0 &lt; 1.
    ''' </summary>
    Public Sub Undo()
        If CanUndo Then
            If HasAddNewKey Then AddData2Stack(rtf1.Text, rtf1.SelectionStart)
            stackIndex -= 1
            GetData2Stack()
            ' At the baseline, the document counts as unchanged. FirstKey True means a later push
            ' takes HasAddNewKey True.
            If stackIndex <= 0 Then
                TextHasChanged = False
                FirstKey = True
            Else
                FirstKey = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Steps up one entry without pushing, so further Redo calls walk up to stackTop.
    ''' </summary>
    Public Sub Redo()
        If CanRedo Then
            stackIndex += 1
            GetData2Stack()
            FirstKey = False
        End If
    End Sub

    Public Sub doCopy()
        If canCopy Then rtf1.Copy()
    End Sub

    ''' <summary>
    ''' Snapshots before the paste only if typing is pending or the text is unchanged, then
    ''' snapshots after it, so the paste becomes a single undo step.
    ''' </summary>
    Public Sub doPaste()
        If canPaste Then
            LockWindowUpdate(rtf1.Handle.ToInt32)
            If HasAddNewKey Or TextHasChanged = False Then AddData2Stack(rtf1.Text, rtf1.SelectionStart)
            rtf1.Paste(DataFormats.GetFormat(DataFormats.Text))
            AddData2Stack(rtf1.Text, rtf1.SelectionStart)
            Refresh4Paste()
            LockWindowUpdate(0)
        End If
    End Sub

    Public Property theFont() As Font
        Get
            Return rtf1.Font
        End Get
        Set(ByVal newFont As Font)
            rtf1.Font = newFont
        End Set
    End Property
    ''' <summary>
    ''' The setter rebuilds the Font at rtfFontSize and recolours everything, since existing RTF
    ''' still carries the old font.
    ''' </summary>
    Public Property theFontName() As String
        Get
            If rtfFontName = "" Then Return rtf1.Font.Name Else Return rtfFontName
        End Get
        Set(ByVal newFontName As String)
            rtfFontName = newFontName
            rtf1.Font = New System.Drawing.Font(rtfFontName, rtfFontSize, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
            Color_All()
        End Set
    End Property
    ''' <summary>
    ''' The setter uses theFontName, so an unset name keeps the current font's name.
    ''' </summary>
    Public Property theFontSize() As Single
        Get
            Return rtfFontSize
        End Get
        Set(ByVal newSize As Single)
            rtfFontSize = newSize
            rtf1.Font = New System.Drawing.Font(theFontName, rtfFontSize, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
            Color_All()
        End Set
    End Property

    Public Property HideSelection() As Boolean
        Get
            Return Me.rtf1.HideSelection
        End Get
        Set(ByVal Value As Boolean)
            Me.rtf1.HideSelection = Value
        End Set
    End Property

    Public Property RightMargin() As Integer
        Get
            Return Me.rtf1.RightMargin
        End Get
        Set(ByVal Value As Integer)
            Me.rtf1.RightMargin = Value
        End Set
    End Property

    Public Property ShowSelectionMargin() As Boolean
        Get
            Return Me.rtf1.ShowSelectionMargin
        End Get
        Set(ByVal Value As Boolean)
            Me.rtf1.ShowSelectionMargin = Value
        End Set
    End Property


    Public Sub selectAll()
        rtf1.SelectionStart = 0
        rtf1.SelectionLength = Len(rtf1.Text)
        rtf1.Focus()
    End Sub

    Public Property SelectionLength() As Integer
        Get
            Return Me.rtf1.SelectionLength
        End Get
        Set(ByVal Value As Integer)
            Me.rtf1.SelectionLength = Value
        End Set
    End Property

    Public Property SelectionStart() As Integer
        Get
            Return Me.rtf1.SelectionStart
        End Get
        Set(ByVal Value As Integer)
            Me.rtf1.SelectionStart = Value
        End Set
    End Property

    Public Property SelectedText() As String
        Get
            Return Me.rtf1.SelectedText
        End Get
        Set(ByVal Value As String)
            Me.rtf1.SelectedText = Value
        End Set
    End Property

    Public Property theText() As String
        Get
            Return Me.rtf1.Text
        End Get
        Set(ByVal Value As String)
            Me.rtf1.Text = Value
        End Set
    End Property

    Public Property theRtf() As String
        Get
            Return Me.rtf1.Rtf
        End Get
        Set(ByVal Value As String)
            Me.rtf1.Rtf = Value
        End Set
    End Property

    ''' <summary>
    ''' Clearing and resetting the plain text drops all RTF colouring. It raises TextChanged but
    ''' pushes no undo entry.
    ''' </summary>
    Public Sub Un_Color()
        Dim plain As String = rtf1.Text
        rtf1.Clear()
        rtf1.Text = plain
    End Sub

    ''' <summary>
    ''' GetLineFromCharIndex is zero-based, so 1 is added.
    ''' </summary>
    Public ReadOnly Property curLine() As Integer
        '所在行
        Get
            Return rtf1.GetLineFromCharIndex(rtf1.SelectionStart) + 1
        End Get
    End Property
    ''' <summary>
    ''' Column = caret - first character of the caret's line + 1. For example, a line starting at
    ''' index 10 with the caret at 13 gives 4.
    ''' </summary>
    Public ReadOnly Property curCol() As Integer
        '所在列
        Get
            Dim lngChr As Integer
            lngChr = SendMessage(rtf1.Handle, EM_LINEINDEX, curLine - 1, 0)
            Return rtf1.SelectionStart + 1 - lngChr
        End Get
    End Property

    Public Property WordWrap() As Boolean
        Get
            Return Me.rtf1.WordWrap
        End Get
        Set(ByVal Value As Boolean)
            Me.rtf1.WordWrap = Value
        End Set
    End Property
    ''' <summary>
    ''' Updated only on MouseDown.
    ''' </summary>
    Public NowPointX As Integer = 0, NowPointY As Integer = 0
    Public ReadOnly Property theNowPointX() As Integer
        Get
            Return NowPointX
        End Get
    End Property
    Public ReadOnly Property theNowPointY() As Integer
        Get
            Return NowPointY
        End Get
    End Property

    Private Sub rtf1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtf1.Click
        RaiseEvent MouseClick()
    End Sub

    ''' <summary>
    ''' The first key after load, save or undo-to-baseline (TextHasChanged False) pushes a baseline
    ''' entry. Back, Delete and Enter push a snapshot before every press, so each is its own undo
    ''' step. Every key, including navigation keys, then sets HasAddNewKey, so a run of typing
    ''' becomes one step and Undo or doPaste snapshots the text after the last key.
    ''' </summary>
    Private Sub rtf1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles rtf1.KeyDown
        If TextHasChanged = False Then
            FirstKey = True
            LockWindowUpdate(rtf1.Handle.ToInt32)
            AddData2Stack(rtf1.Text, rtf1.SelectionStart)
            LockWindowUpdate(0)
        End If
        FirstKey = False
        If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Or e.KeyCode = Keys.Enter Then
            LockWindowUpdate(rtf1.Handle.ToInt32)
            AddData2Stack(rtf1.Text, rtf1.SelectionStart)
            LockWindowUpdate(0)
        End If
        HasAddNewKey = True
    End Sub

End Class
