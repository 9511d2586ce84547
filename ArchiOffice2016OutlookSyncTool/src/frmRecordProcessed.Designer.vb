<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRecordProcessed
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
        Dim UltraProgressBarAppearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRecordProcessed))
        Me.pbProg = New Infragistics.Win.UltraWinProgressBar.UltraProgressBar()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.Text2 = New System.Windows.Forms.Label()
        Me.txtProg = New System.Windows.Forms.Label()
        Me.Pnl2 = New System.Windows.Forms.Panel()
        Me.Pnl2.SuspendLayout()
        Me.SuspendLayout()
        '
        'pbProg
        '
        Me.pbProg.BorderStyle = Infragistics.Win.UIElementBorderStyle.InsetSoft
        UltraProgressBarAppearance1.BackColor = System.Drawing.Color.DarkBlue
        UltraProgressBarAppearance1.ForeColor = System.Drawing.Color.White
        Me.pbProg.FillAppearance = UltraProgressBarAppearance1
        Me.pbProg.Location = New System.Drawing.Point(11, 22)
        Me.pbProg.Name = "pbProg"
        Me.pbProg.Size = New System.Drawing.Size(313, 18)
        Me.pbProg.TabIndex = 6
        Me.pbProg.Text = "[Formatted]"
        '
        'cmdCancel
        '
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdCancel.Image = CType(resources.GetObject("cmdCancel.Image"), System.Drawing.Image)
        Me.cmdCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCancel.Location = New System.Drawing.Point(270, 78)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(73, 35)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "&Cancel "
        Me.cmdCancel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Text2
        '
        Me.Text2.Location = New System.Drawing.Point(13, 4)
        Me.Text2.Name = "Text2"
        Me.Text2.Size = New System.Drawing.Size(135, 14)
        Me.Text2.TabIndex = 5
        Me.Text2.Text = "Records Processed:"
        '
        'txtProg
        '
        Me.txtProg.Location = New System.Drawing.Point(153, 4)
        Me.txtProg.Name = "txtProg"
        Me.txtProg.Size = New System.Drawing.Size(176, 14)
        Me.txtProg.TabIndex = 5
        Me.txtProg.Text = "0/0"
        '
        'Pnl2
        '
        Me.Pnl2.Controls.Add(Me.pbProg)
        Me.Pnl2.Controls.Add(Me.Text2)
        Me.Pnl2.Controls.Add(Me.txtProg)
        Me.Pnl2.Location = New System.Drawing.Point(141, 22)
        Me.Pnl2.Name = "Pnl2"
        Me.Pnl2.Size = New System.Drawing.Size(336, 45)
        Me.Pnl2.TabIndex = 5
        '
        'frmRecordProcessed
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(618, 134)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.Pnl2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmRecordProcessed"
        Me.Text = "ArchiOffice Outlook Sync Tool Progress"
        Me.Pnl2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pbProg As Infragistics.Win.UltraWinProgressBar.UltraProgressBar
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents Text2 As System.Windows.Forms.Label
    Friend WithEvents txtProg As System.Windows.Forms.Label
    Friend WithEvents Pnl2 As System.Windows.Forms.Panel
End Class
