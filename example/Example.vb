''' <summary>
''' A short host for ScEditOcx: opens the HTML file named on the command line, saves it back from
''' the menu, and shows the caret's line and column in the title.
''' </summary>
Module Example
    Sub Main(ByVal args() As String)
        Dim form As New Form With {.Size = New Size(800, 600)}
        Dim editor As New sceditocx.ScEditOcx With {.Dock = DockStyle.Fill}
        Dim edit As New ToolStripMenuItem("Edit")
        edit.DropDownItems.Add("Save", Nothing, Sub() editor.SaveFile(args(0)))
        edit.DropDownItems.Add("Undo", Nothing, Sub() editor.Undo())
        edit.DropDownItems.Add("Redo", Nothing, Sub() editor.Redo())
        edit.DropDownItems.Add("Copy", Nothing, Sub() editor.doCopy())
        edit.DropDownItems.Add("Paste", Nothing, Sub() editor.doPaste())
        edit.DropDownItems.Add("Select all", Nothing, Sub() editor.selectAll())
        Dim menu As New MenuStrip
        menu.Items.Add(edit)
        form.Controls.Add(editor)
        form.Controls.Add(menu)
        form.MainMenuStrip = menu
        AddHandler editor.SelectionChange, Sub() form.Text = "Line " & editor.curLine & ", column " & editor.curCol
        If args.Length > 0 Then editor.OpenFile(args(0))
        Application.Run(form)
    End Sub
End Module
