''' <summary>
''' FrmMain's version button opens this: the program's name and the running assembly's version.
''' </summary>
Public Class About
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button

    ''' <summary>
    ''' The whole dialog is built in this constructor, with no designer file. Its labels, button and
    ''' form settings are all set here.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.lblProduct = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.SuspendLayout()

        Me.lblProduct.Location = New System.Drawing.Point(12, 15)
        Me.lblProduct.Size = New System.Drawing.Size(296, 20)
        Me.lblProduct.Text = "نرم افزار هوش تجاری راهکار"
        Me.lblProduct.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)

        Me.lblVersion.Location = New System.Drawing.Point(12, 45)
        Me.lblVersion.Size = New System.Drawing.Size(296, 20)
        ' The version shown is read at run time from the assembly that contains this form.
        Me.lblVersion.Text = "نسخه نرم افزار : " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString

        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(120, 80)
        Me.btnOK.Size = New System.Drawing.Size(80, 25)
        Me.btnOK.Text = "تایید"

        ' Making btnOK both the Accept and the Cancel button lets Enter and Esc each close the
        ' dialog with DialogResult.OK.
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(320, 117)
        Me.Controls.Add(Me.lblProduct)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.btnOK)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "About"
        ' With RightToLeftLayout also True, the form is mirrored, so the given X locations are
        ' measured from the right edge.
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.ShowInTaskbar = False
        ' CenterParent centers the dialog over its owner when it is shown with ShowDialog.
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "درباره نرم افزار"
        Me.ResumeLayout(False)
    End Sub

End Class
