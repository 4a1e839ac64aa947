''' <summary>
''' The purchase notice that Sub New shows once the evaluation has run out.
''' </summary>
Public Class htmldig
    Inherits System.Windows.Forms.Form

    Sub New()
        MyBase.New()
        Dim notice As New System.Windows.Forms.Label
        notice.Dock = System.Windows.Forms.DockStyle.Fill
        notice.Text = "This CodeEdit control is evaluation version just for 30 days period!" & vbCrLf & _
            "You can get authorization version for low price,to buy it or learn more please visit:" & vbCrLf & _
            "http://www.vendor-site.example" & vbCrLf & "http://www.vendor-net.example"
        Me.Controls.Add(notice)
        Me.Text = "CodeEdit evaluation"
        Me.Size = New System.Drawing.Size(480, 160)
    End Sub

End Class
