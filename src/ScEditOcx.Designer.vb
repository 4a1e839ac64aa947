Partial Public Class ScEditOcx
    Inherits System.Windows.Forms.UserControl

    '用于控制的 Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        '如果该控件已经被释放
        If disposing Then
            '请在此处用组件释放代码
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents rtf1 As System.Windows.Forms.RichTextBox
    '注:下面的 Windows 窗体设计器所需的过程
    '可以使用 Windows 窗体设计器修改它
    '请不使用代码编辑器修改它
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.rtf1 = New System.Windows.Forms.RichTextBox
        Me.SuspendLayout()
        '
        'rtf1
        '
        Me.rtf1.Font = New System.Drawing.Font("Arial", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtf1.HideSelection = False
        Me.rtf1.Location = New System.Drawing.Point(104, 40)
        Me.rtf1.Name = "rtf1"
        Me.rtf1.Size = New System.Drawing.Size(136, 96)
        Me.rtf1.TabIndex = 0
        Me.rtf1.Text = ""
        '
        'ScEditOcx
        '
        Me.Controls.Add(Me.rtf1)
        Me.Name = "ScEditOcx"
        Me.Size = New System.Drawing.Size(328, 248)
        Me.ResumeLayout(False)

    End Sub

End Class
