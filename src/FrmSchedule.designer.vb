Partial Class FrmSchedule
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.ctlSlider1 = New Schedule_Me.CtlSlider
        Me.SuspendLayout()
        '
        'ctlSlider1
        '
        Me.ctlSlider1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlSlider1.BackColor = System.Drawing.SystemColors.Window
        Me.ctlSlider1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ctlSlider1.Location = New System.Drawing.Point(12, 12)
        Me.ctlSlider1.Name = "ctlSlider1"
        Me.ctlSlider1.Size = New System.Drawing.Size(821, 384)
        Me.ctlSlider1.TabIndex = 2
        '
        'FrmSchedule
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(845, 408)
        Me.Controls.Add(Me.ctlSlider1)
        Me.Name = "FrmSchedule"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FrmSchedule"
        AddHandler Me.Load, AddressOf Me.FrmScheduleLoad
        Me.ResumeLayout(False)

    End Sub
    Private ctlSlider1 As Schedule_Me.CtlSlider
End Class
