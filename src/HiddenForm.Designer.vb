Partial Class HiddenForm
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer = Nothing

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(0, 0)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "HiddenForm"
        Me.Text = "HiddenForm"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized

        AddHandler Me.Load, AddressOf Me.HiddenForm_Load
        AddHandler Me.FormClosing, AddressOf Me.HiddenForm_FormClosing

        Me.ResumeLayout(False)

    End Sub

End Class
