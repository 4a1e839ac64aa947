''' <summary>
''' Runs each job of ScEditOcx on a shown form under Xvfb, as a host does, and closes the boxes the
''' control opens. Needs MONO_REGISTRY_PATH at a new empty folder (a new machine), and stubs on
''' PATH and LD_LIBRARY_PATH. Keys and clicks go through the X server's XTEST, as from a keyboard
''' and a mouse.
''' </summary>
Module Tests
    ''' <summary>
    ''' Runs the ScEditOcx tests in a fixed order through Run, which counts passes and failures and
    ''' turns them into the exit code. Host builds an editor on a shown, focused form. Press and
    ''' Click send real input through XTEST on the one shared display connection, and Settle flushes
    ''' that input and pumps messages so the control's handlers run before anything is checked. A
    ''' 100 ms timer closes modal boxes and records their types in closed, which the evaluation
    ''' tests read. The evaluation tests share one registry value, so Expired must come last.
    ''' </summary>
    Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
    Declare Function XSetInputFocus Lib "libX11.so.6" (ByVal display As IntPtr, ByVal window As IntPtr, ByVal revertTo As Integer, ByVal time As IntPtr) As Integer
    Declare Function XSync Lib "libX11.so.6" (ByVal display As IntPtr, ByVal discard As Boolean) As Integer
    Declare Function XStringToKeysym Lib "libX11.so.6" (ByVal name As String) As IntPtr
    Declare Function XKeysymToKeycode Lib "libX11.so.6" (ByVal display As IntPtr, ByVal keysym As IntPtr) As Byte
    Declare Function XTestFakeKeyEvent Lib "libXtst.so.6" (ByVal display As IntPtr, ByVal keycode As Integer, ByVal press As Boolean, ByVal delay As IntPtr) As Integer
    Declare Function XTestFakeMotionEvent Lib "libXtst.so.6" (ByVal display As IntPtr, ByVal screen As Integer, ByVal x As Integer, ByVal y As Integer, ByVal delay As IntPtr) As Integer
    Declare Function XTestFakeButtonEvent Lib "libXtst.so.6" (ByVal display As IntPtr, ByVal button As Integer, ByVal press As Boolean, ByVal delay As IntPtr) As Integer

    ''' <summary>
    ''' The key and value name under which the control keeps its trial marker; Evaluation expects no
    ''' value there at first, which holds only with a fresh registry folder.
    ''' </summary>
    Const TRIAL_KEY As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate"
    ''' <summary>
    ''' The value left in NetID once the evaluation has run out; Expired expects every rejected
    ''' marker to be replaced by exactly this string.
    ''' </summary>
    Const EXPIRED_MARKER As String = "e15ge349k143265tnk"
    ''' <summary>
    ''' The order matches "?-tvc" in Colours: index 0 gives '-', 1 gives 't', 2 gives 'v' and 3
    ''' gives 'c', while a colour not in the list gives IndexOf -1 and so '?'.
    ''' </summary>
    ReadOnly PALETTE() As Integer = {Color.Black.ToArgb(), Color.Blue.ToArgb(), Color.Maroon.ToArgb(), Color.Green.ToArgb()}
    ''' <summary>
    ''' One connection serves all focus and XTEST calls, so an X server must already be running when
    ''' the module is first used.
    ''' </summary>
    ReadOnly display As IntPtr = XOpenDisplay(IntPtr.Zero)
    ''' <summary>
    ''' Filled by CloseBoxes; each test clears it just before the step whose boxes it checks.
    ''' </summary>
    ReadOnly closed As New List(Of String)
    Dim passed As Integer, failed As Integer

    Sub Main()
        ' A forms timer ticks on the UI thread whenever messages are pumped, including inside a
        ' modal box's own loop, so boxes opened by a constructor or by Dispose still get closed.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, AddressOf CloseBoxes
        closer.Start()
        Run("evaluation: a first creation writes the marker, a later one reads it", AddressOf Evaluation)
        Run("initinterface colours tags, values and comments", AddressOf ColourRules)
        Run("initinterface escapes the text and keeps it", AddressOf RoundTrip)
        Run("Color_All, Color_Select and Un_Color", AddressOf Colouring)
        Run("OpenFile and SaveFile", AddressOf OpenAndSave)
        Run("typing recolours the tag or comment at the caret", AddressOf Typing)
        Run("doPaste and Ctrl+V colour the paste, Undo removes it", AddressOf Paste)
        Run("Undo and Redo step through typing, Back, Delete and Enter", AddressOf UndoRedo)
        Run("doCopy and the edit state", AddressOf CopyAndState)
        Run("theFontName and theFontSize recolour", AddressOf Fonts)
        Run("curLine and curCol", AddressOf Caret)
        Run("mouse, selection and text events", AddressOf Events)
        Run("the editor fills the control", AddressOf Layout)
        Run("evaluation: an expired marker keeps the editor away", AddressOf Expired) ' last: the marker stays expired
        Console.WriteLine(passed & " passed, " & failed & " failed")
        ' A nonzero exit code lets a calling script see that any test failed.
        Environment.Exit(If(failed = 0, 0, 1))
    End Sub

    Sub Run(ByVal name As String, ByVal test As Action)
        ' Catching every exception keeps one failure from stopping the rest, but forms, clipboard
        ' and registry state left by a failed test carry over.
        Try
            test()
            passed += 1
            Console.WriteLine("pass: " & name)
        Catch ex As Exception
            failed += 1
            Console.WriteLine("FAIL: " & name & ": " & ex.ToString())
        End Try
    End Sub

    Sub Same(ByVal expected As Object, ByVal actual As Object, ByVal what As String)
        ' Object.Equals compares boxed values by type as well as value, so an Integer expectation
        ' matches only an Integer result; this is why several checks join values into one string
        ' first.
        If Not Object.Equals(expected, actual) Then Throw New Exception(what & ": expected [" & CStr(expected) & "], got [" & CStr(actual) & "]")
    End Sub

    ''' <summary>Closes the modal boxes the control opens, noting their kinds.</summary>
    Sub CloseBoxes(ByVal sender As Object, ByVal e As EventArgs)
        ' Leaving the loop right after Close avoids changing OpenForms while it is enumerated, so
        ' at most one box closes per tick.
        For Each f As Form In Application.OpenForms
            If f.Modal Then
                closed.Add(f.GetType().Name)
                f.Close()
                Exit Sub
            End If
        Next
    End Sub

    Sub Settle()
        ' XSync sends the queued fake events to the server and waits for them; the roughly 200 ms
        ' of DoEvents that follows lets the form receive and handle them.
        XSync(display, False)
        For i As Integer = 1 To 20
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>An editor filling a shown form that has the keyboard focus, as a window manager gives it.</summary>
    Function Host() As ScEditOcx
        Dim form As New Form With {.Size = New Size(600, 300)}
        Dim editor As New ScEditOcx With {.Dock = DockStyle.Fill}
        form.Controls.Add(editor)
        form.Show()
        Settle()
        ' Gives the form the X input focus so XTEST keys reach it; revert mode 2 is Xlib's
        ' RevertToParent. The box then gets WinForms focus as well.
        XSetInputFocus(display, form.Handle, 2, IntPtr.Zero)
        Settle()
        editor.getRichTextBox.Focus()
        Return editor
    End Function

    ''' <summary>Presses the keys, named as X keysyms, in order and lets them go in reverse, one at a time.</summary>
    Sub Press(ByVal ParamArray keysyms() As String)
        For Each name As String In keysyms
            ' Pressing in order and releasing in reverse holds earlier keys down, so ("Control_L",
            ' "v") types Ctrl+V.
            XTestFakeKeyEvent(display, XKeysymToKeycode(display, XStringToKeysym(name)), True, IntPtr.Zero)
            Settle()
        Next
        For i As Integer = keysyms.Length - 1 To 0 Step -1
            XTestFakeKeyEvent(display, XKeysymToKeycode(display, XStringToKeysym(keysyms(i))), False, IntPtr.Zero)
            Settle()
        Next
    End Sub

    Sub Click(ByVal box As Control, ByVal button As Integer)
        ' (30, 8) is in the box's client coordinates; Events checks that the control reports this
        ' same point.
        Dim p As Point = box.PointToScreen(New Point(30, 8))
        ' Screen -1 makes XTest use the current screen.
        XTestFakeMotionEvent(display, -1, p.X, p.Y, IntPtr.Zero)
        ' X button 1 is the left button and 3 the right, which matches "up Left" and "up Right" in
        ' Events.
        XTestFakeButtonEvent(display, button, True, IntPtr.Zero)
        XTestFakeButtonEvent(display, button, False, IntPtr.Zero)
        Settle()
    End Sub

    Function FileWith(ByVal text As String) As String
        ' GetTempFileName creates an empty file, which is then overwritten; the files are left
        ' behind.
        FileWith = IO.Path.GetTempFileName()
        IO.File.WriteAllText(FileWith, text)
    End Function

    ''' <summary>
    ''' A letter a character, line breaks left out: t tag, v attribute value, c comment, - black.
    ''' Mono reads the colour of a document's last character as empty, so the documents end with a
    ''' line break.
    ''' </summary>
    Function Colours(ByVal box As RichTextBox) As String
        ' Select moves the selection, so it is saved here and restored after the scan.
        Dim start As Integer = box.SelectionStart, length As Integer = box.SelectionLength
        Dim text As String = box.Text, letters As New System.Text.StringBuilder
        For i As Integer = 0 To text.Length - 1
            ' Skipping line feeds lets the expected strings list only the visible characters.
            If text.Chars(i) = vbLf Then Continue For
            box.Select(i, 1)
            ' For example, a blue character gives IndexOf 1 and so the letter at position 2, 't'.
            letters.Append("?-tvc".Chars(1 + Array.IndexOf(PALETTE, box.SelectionColor.ToArgb())))
        Next
        box.Select(start, length)
        Return letters.ToString()
    End Function

    ''' <summary>A trial marker in the layout Sub New writes, for the given day.</summary>
    Function Marker(ByVal day As Date) As String
        ' Each two-digit part has its zeros turned into 'e' and is then spread out with filler,
        ' for example "07" as a year gives "e07". The result is always 18 characters long.
        Dim y As String = day.ToString("yy").Replace("0", "e"), m As String = day.ToString("MM").Replace("0", "e"), d As String = day.ToString("dd").Replace("0", "e")
        Return y(0) & "0" & y(1) & "x" & m(0) & "00" & m(1) & "x" & d(0) & "000" & d(1) & "xxxx"
    End Function

    Sub Evaluation()
        Dim trial As RegistryKey = Registry.LocalMachine.CreateSubKey(TRIAL_KEY)
        Same(Nothing, trial.GetValue("NetID"), "a new machine has no marker")
        Same(True, Host().getRichTextBox IsNot Nothing, "the first creation opens the editor")
        Dim written As String = trial.GetValue("NetID")
        ' Position 0, a literal '0' and position 2 are compared with the first three characters of
        ' Marker, so only the year part of the written value is checked.
        Same(Marker(Date.Today).Substring(0, 3), written(0) & "0" & written(2), "the marker holds this year")
        ' A second instance on the same machine; it is never shown, so its box is read without
        ' Host.
        Dim later As New ScEditOcx
        Same(written, trial.GetValue("NetID"), "a later creation keeps the marker")
        Same(True, later.getRichTextBox IsNot Nothing, "a later creation opens the editor")
        closed.Clear()
        ' Disposing opens the days-left box, which the timer closes and records during its modal
        ' loop.
        later.Dispose()
        Same("MessageBoxForm", String.Join(",", closed), "disposing shows the days-left notice")
    End Sub

    Sub Expired()
        Dim trial As RegistryKey = Registry.LocalMachine.CreateSubKey(TRIAL_KEY)
        ' A marker 40 days old, one dated two days ahead, and the expired value itself: each one
        ' must leave the expired value in place, show two boxes and give no box.
        For Each marked As String In {Marker(Date.Today.AddDays(-40)), Marker(Date.Today.AddDays(2)), EXPIRED_MARKER}
            trial.SetValue("NetID", marked)
            closed.Clear()
            Dim editor As New ScEditOcx
            Same(EXPIRED_MARKER, trial.GetValue("NetID"), "the marker after " & marked)
            ' The message box comes first and then the htmldig notice, in the order the timer
            ' found and closed them.
            Same("MessageBoxForm,htmldig", String.Join(",", closed), "the boxes for " & marked)
            Same(Nothing, editor.getRichTextBox, "the editor for " & marked)
            Settle() ' lets the browser stand-in print before the summary
        Next
    End Sub

    Sub ColourRules()
        Dim box As New RichTextBox
        ' Each pair holds a source and its letters. In the first pair, "<a href=" gives 8 't', "x"
        ' with its quotes gives 'vvv', "go" between tags stays black. In the second, quotes
        ' outside a tag stay black. The last two show an unclosed value or comment running to the
        ' end.
        For Each rule As String() In {
            New String() {"<a href=""x"" id='y' >go</a>", "ttttttttvvvttttvvvtt--tttt"},
            New String() {"""q"" <!-- <b> -->b", "----cccccccccccc-"},
            New String() {"xy<i class=""q", "--tttttttttvv"},
            New String() {"xy<!-- <b>", "--cccccccc"}}
            ' The appended line feed is the trailing break that Colours needs; size 10 gives
            ' \fs20.
            box.Rtf = New d4codeEditInterface.d4codeEditClass().initinterface(rule(0) & vbLf, "", 10)
            Same(rule(1), Colours(box), rule(0))
        Next
    End Sub

    Sub RoundTrip()
        Dim text As String = "{a}\b" & vbLf & vbTab & "中文 <p>" & vbLf & "c"
        Dim rtf As String = New d4codeEditInterface.d4codeEditClass().initinterface(text, "Serif", 12)
        ' 中 and 文 are U+4E2D and U+6587, that is 20013 and 25991 in decimal, each followed by '?'.
        ' Size 12 doubles to \fs24.
        Same(True, rtf.Contains("\{a\}\\b\par") And rtf.Contains("\tab \u20013?\u25991?") And rtf.Contains("\f0\fnil Serif;") And rtf.Contains("\fs24"), rtf)
        Dim box As New RichTextBox With {.Rtf = rtf}
        ' Each line feed became \par, which reads back as a single line feed, so the text matches
        ' exactly.
        Same(text, box.Text, "the text read back")
    End Sub

    Sub Colouring()
        Dim editor As ScEditOcx = Host()
        Dim text As String = "<b>bold</b>" & vbLf & "<i>it</i>" & vbLf
        editor.theText = text
        editor.Color_All()
        ' Line one gives ttt----tttt and line two ttt--tttt; the line feeds are skipped by
        ' Colours.
        Same("ttt----ttttttt--tttt", Colours(editor.getRichTextBox), "Color_All")
        editor.Un_Color()
        Same(text, editor.theText, "Un_Color keeps the text")
        Same("--------------------", Colours(editor.getRichTextBox), "Un_Color")
        ' Index 11 is the first line feed, so 12 to 14 is "<i>" on line two; it shows as letters
        ' 11 to 13.
        editor.SelectionStart = 12
        editor.SelectionLength = 3
        editor.Color_Select()
        Same("-----------ttt------", Colours(editor.getRichTextBox), "Color_Select")
    End Sub

    Sub OpenAndSave()
        Dim editor As ScEditOcx = Host()
        Dim page As String = "<html>" & vbLf & "<a href=""x"" id=y>go</a>" & vbLf & "<!-- end --></html>" & vbLf
        Dim path As String = FileWith(page)
        editor.OpenFile(path)
        Same(page, editor.theText, "the opened text")
        ' The quoted "x" is a value, but the unquoted y in id=y stays tag blue.
        Same("tttttttttttttt" & "vvvtttttt--tttt" & "cccccccccccc" & "ttttttt", Colours(editor.getRichTextBox), "the opened colours")
        ' Booleans concatenate as "True" or "False".
        Same("False False", editor.TextHasChanged & " " & editor.CanUndo, "changed and undo after OpenFile")
        editor.SelectedText = "<p>"
        Same(True, editor.TextHasChanged, "changed after an edit")
        editor.SaveFile(path)
        Same(editor.theText, IO.File.ReadAllText(path), "the saved text")
        Same(False, editor.TextHasChanged, "changed after SaveFile")
    End Sub

    Sub Typing()
        Dim editor As ScEditOcx = Host()
        editor.theText = "<b>x</b> <!-- c --> <i>" & vbLf
        editor.SelectionStart = 2
        ' With the caret at 2, "r" turns "<b>" into "<br>". Only the tag at the caret is
        ' recoloured, so the rest stays black.
        Press("r")
        Same("<br>x</b> <!-- c --> <i>" & vbLf, editor.theText, "the text after a key")
        Same("tttt--------------------", Colours(editor.getRichTextBox), "the tag at the caret")
        ' The caret stays just after the typed character even after recolouring.
        Same(3, editor.SelectionStart, "the caret after recolouring")
        ' Index 15 lies inside "<!-- c -->", which starts at 10. After "z" only that comment, now
        ' 11 characters, turns green, and "<i>" stays black.
        editor.SelectionStart = 15
        Press("z")
        Same("tttt------ccccccccccc----", Colours(editor.getRichTextBox), "the comment at the caret")
    End Sub

    Sub Paste()
        Dim editor As ScEditOcx = Host()
        editor.OpenFile(FileWith("<p>ab</p>" & vbLf))
        Clipboard.SetText("<i>bc</i>")
        editor.SelectionStart = 5
        editor.doPaste()
        Same("<p>ab<i>bc</i></p>" & vbLf, editor.theText, "doPaste")
        Same("ttt--ttt--tttttttt", Colours(editor.getRichTextBox), "the colours after doPaste")
        editor.Undo()
        Same("<p>ab</p>" & vbLf, editor.theText, "Undo after doPaste")
        editor.SelectionStart = 0
        ' Ctrl+V goes through the control's key handling rather than through doPaste.
        Press("Control_L", "v")
        Same("<i>bc</i><p>ab</p>" & vbLf, editor.theText, "Ctrl+V")
        ' Only the nine pasted characters are compared.
        Same("ttt--tttt", Colours(editor.getRichTextBox).Substring(0, 9), "the colours after Ctrl+V")
        editor.Undo()
        Same("<p>ab</p>" & vbLf, editor.theText, "Undo after Ctrl+V")
    End Sub

    Sub UndoRedo()
        Dim editor As ScEditOcx = Host()
        Dim pushed As Integer = 0, restored As Integer = 0
        AddHandler editor.DataStackIn, Sub() pushed += 1
        AddHandler editor.DataStackOut, Sub() restored += 1
        editor.OpenFile(FileWith("<p>ab</p>"))
        editor.SelectionStart = 4
        ' From "<p>ab</p>" with the caret between a and b: x, y and z give "<p>axyzb</p>",
        ' BackSpace removes z, Delete removes b, End only moves the caret, and Return adds a line
        ' feed.
        For Each key As String In {"x", "y", "z", "BackSpace", "Delete", "End", "Return"}
            Press(key)
        Next
        ' The texts Undo walks back through. The three typed letters undo as one step, and End
        ' makes no step.
        Dim steps() As String = {"<p>axy</p>" & vbLf, "<p>axy</p>", "<p>axyb</p>", "<p>axyzb</p>", "<p>ab</p>"}
        Same(steps(0), editor.theText, "the typed text")
        For i As Integer = 1 To 4
            Same(True, editor.CanUndo, "CanUndo before undo " & i)
            editor.Undo()
            Same(steps(i), editor.theText, "undo " & i)
        Next
        Same("False True", editor.CanUndo & " " & editor.CanRedo, "CanUndo and CanRedo at the start")
        For i As Integer = 3 To 0 Step -1
            editor.Redo()
            Same(steps(i), editor.theText, "redo to " & i)
        Next
        Same(False, editor.CanRedo, "CanRedo at the end")
        ' The restored count is the 4 undos plus the 4 redos above.
        Same("5 8", pushed & " " & restored, "DataStackIn and DataStackOut")
        Press("q")
        editor.OpenFile(FileWith("<i>c</i>"))
        editor.Undo()
        ' OpenFile clears the history, so Undo finds nothing to undo: the opened text stays and
        ' CanUndo is False.
        Same("<i>c</i> False", editor.theText & " " & editor.CanUndo, "Undo after typing and OpenFile")
        editor.SelectionStart = 8
        Press("BackSpace")
        Press("BackSpace")
        editor.Undo()
        ' The two BackSpaces from index 8 leave "<i>c<", and one Undo gives back only the last
        ' character removed.
        Same("<i>c</i", editor.theText, "one Undo after two BackSpaces")
    End Sub

    Sub CopyAndState()
        Dim editor As ScEditOcx = Host()
        editor.theText = "<b>copy</b>"
        Same("False False", editor.canCopy & " " & editor.canDelete, "with no selection")
        editor.SelectionStart = 3
        editor.SelectionLength = 4
        ' The four characters selected from index 3 are "copy".
        Same("True True", editor.canCopy & " " & editor.canDelete, "with a selection")
        editor.doCopy()
        Same("copy True", Clipboard.GetText() & " " & editor.canPaste, "the copied text and canPaste")
        editor.selectAll()
        ' "<b>copy</b>" is 11 characters.
        Same(11, editor.SelectionLength, "selectAll")
    End Sub

    Sub Fonts()
        Dim editor As ScEditOcx = Host()
        Dim name As String = FontFamily.GenericMonospace.Name
        editor.theText = "<b>xy</b>" & vbLf
        editor.theFontName = name
        editor.theFontSize = 12
        Same(name & " 12", editor.theFont.Name & " " & editor.theFont.Size, "the box's font")
        Same("ttt--tttt", Colours(editor.getRichTextBox), "the colours")
        editor.getRichTextBox.Select(3, 1)
        ' Index 3 is the black 'x', so the font holds for uncoloured text as well as for tags.
        Same(name & " 12", editor.getRichTextBox.SelectionFont.Name & " " & editor.getRichTextBox.SelectionFont.Size, "the coloured text's font")
    End Sub

    Sub Caret()
        Dim editor As ScEditOcx = Host()
        editor.OpenFile(FileWith("<p>" & vbLf & "ab" & vbLf & "<i>cd</i>"))
        editor.SelectionStart = 5
        Same("2:2", editor.curLine & ":" & editor.curCol, "line and column on line 2")
        editor.SelectionStart = 10
        Same("3:4", editor.curLine & ":" & editor.curCol, "line and column on line 3")
    End Sub

    Sub Events()
        Dim editor As ScEditOcx = Host()
        Dim seen As New List(Of String)
        AddHandler editor.theMouseDown, Sub(s, e) seen.Add("down")
        AddHandler editor.theMouseUp, Sub(s, e) seen.Add("up " & e.Button.ToString())
        AddHandler editor.OnContextMenu, Sub(s, e) seen.Add("menu")
        AddHandler editor.MouseClick, Sub() seen.Add("click")
        AddHandler editor.SelectionChange, Sub() seen.Add("selection")
        AddHandler editor.TextChange, Sub() seen.Add("text")
        editor.theText = "<p>click</p>"
        Same(True, seen.Contains("text"), "TextChange on a new text")
        seen.Clear()
        Click(editor.getRichTextBox, 1)
        Click(editor.getRichTextBox, 3)
        ' Each click fires down, click, then selection for the left button or menu for the right,
        ' and finally up.
        Same("down,click,selection,up Left,down,click,menu,up Right", String.Join(",", seen), "the events of a left and a right click")
        Same("30:8", editor.theNowPointX & ":" & editor.theNowPointY, "the mouse-down point")
    End Sub

    Sub Layout()
        Dim editor As New ScEditOcx
        editor.Size = New Size(300, 200)
        ' The box fills the control even with no form and no Dock set.
        Same(New Rectangle(0, 0, 300, 200), editor.getRichTextBox.Bounds, "the box's bounds")
    End Sub

End Module
