<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmHelpFindServerNameManually
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtHelp = New System.Windows.Forms.TextBox
        Me.btnClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'txtHelp
        '
        Me.txtHelp.Location = New System.Drawing.Point(12, 12)
        Me.txtHelp.Multiline = True
        Me.txtHelp.Name = "txtHelp"
        Me.txtHelp.ReadOnly = True
        Me.txtHelp.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtHelp.Size = New System.Drawing.Size(456, 210)
        Me.txtHelp.TabIndex = 1
        Me.txtHelp.TabStop = False
        Me.txtHelp.Text = "برای یافتن نام سرور پایگاه داده به صورت دستی:" & vbCrLf & vbCrLf & _
            "1- پنجره Command Prompt (cmd) را باز کنید." & vbCrLf & _
            "2- دستور hostname را اجرا کنید تا نام این رایانه نمایش داده شود." & vbCrLf & _
            "3- دستور sc query state= all | find ""MSSQL"" را اجرا کنید تا سرویس های SQL Server نمایش داده شوند." & vbCrLf & _
            "4- اگر نام سرویس MSSQLSERVER باشد، نام سرور همان نام رایانه (یا .) است؛ اگر به شکل MSSQL$NAME باشد، نام سرور ""نام رایانه\NAME"" است." & vbCrLf & _
            "5- سروری که روی درگاه دیگری است با نشانی و درگاه نوشته می شود، مانند 127.0.0.1,1433" & vbCrLf & vbCrLf & _
            "نام یافته شده را در کادر نام سرور بنویسید."
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(351, 228)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(117, 21)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "بستن"
        '
        'FrmHelpFindServerNameManually
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(480, 258)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.txtHelp)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmHelpFindServerNameManually"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "یافتن نام سرور به صورت دستی"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtHelp As System.Windows.Forms.TextBox
    Friend WithEvents btnClose As System.Windows.Forms.Button
End Class
