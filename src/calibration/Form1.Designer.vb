Namespace Calibration
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btn_browse = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tb_additive_value = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tb_largest_value = New System.Windows.Forms.TextBox()
        Me.btn_calibrate = New System.Windows.Forms.Button()
        Me.lbl_processing = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 82)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(202, 24)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Choose file to Calibrate"
        '
        'btn_browse
        '
        Me.btn_browse.Location = New System.Drawing.Point(306, 85)
        Me.btn_browse.Name = "btn_browse"
        Me.btn_browse.Size = New System.Drawing.Size(143, 23)
        Me.btn_browse.TabIndex = 1
        Me.btn_browse.Text = "Browse"
        Me.btn_browse.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(12, 142)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(217, 24)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Additive calibration value"
        '
        'tb_additive_value
        '
        Me.tb_additive_value.Location = New System.Drawing.Point(306, 142)
        Me.tb_additive_value.Name = "tb_additive_value"
        Me.tb_additive_value.Size = New System.Drawing.Size(143, 20)
        Me.tb_additive_value.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(12, 214)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(281, 24)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Largest value to apply calibration"
        '
        'tb_largest_value
        '
        Me.tb_largest_value.Location = New System.Drawing.Point(306, 214)
        Me.tb_largest_value.Name = "tb_largest_value"
        Me.tb_largest_value.Size = New System.Drawing.Size(143, 20)
        Me.tb_largest_value.TabIndex = 5
        '
        'btn_calibrate
        '
        Me.btn_calibrate.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_calibrate.Location = New System.Drawing.Point(131, 284)
        Me.btn_calibrate.Name = "btn_calibrate"
        Me.btn_calibrate.Size = New System.Drawing.Size(242, 37)
        Me.btn_calibrate.TabIndex = 6
        Me.btn_calibrate.Text = "Calibrate"
        Me.btn_calibrate.UseVisualStyleBackColor = True
        '
        'lbl_processing
        '
        Me.lbl_processing.AutoSize = True
        Me.lbl_processing.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_processing.Location = New System.Drawing.Point(207, 344)
        Me.lbl_processing.Name = "lbl_processing"
        Me.lbl_processing.Size = New System.Drawing.Size(97, 20)
        Me.lbl_processing.TabIndex = 7
        Me.lbl_processing.Text = "Processing"
        Me.lbl_processing.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(185, 20)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(155, 31)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Calibration"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(514, 403)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lbl_processing)
        Me.Controls.Add(Me.btn_calibrate)
        Me.Controls.Add(Me.tb_largest_value)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.tb_additive_value)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btn_browse)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Form1"
        Me.Text = "Offline Calibration Adjustment"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btn_browse As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tb_additive_value As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tb_largest_value As System.Windows.Forms.TextBox
    Friend WithEvents btn_calibrate As System.Windows.Forms.Button
    Friend WithEvents lbl_processing As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label

End Class
End Namespace
