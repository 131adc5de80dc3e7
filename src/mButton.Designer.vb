<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mButton
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mButton))
        Me.lblCaption = New System.Windows.Forms.Label
        Me.picBtn = New System.Windows.Forms.PictureBox
        Me.lblExtraText = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblCaption
        '
        Me.lblCaption.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCaption.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblCaption.ForeColor = System.Drawing.Color.White
        Me.lblCaption.Location = New System.Drawing.Point(1, 137)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(144, 14)
        Me.lblCaption.Text = "Label1"
        '
        'picBtn
        '
        Me.picBtn.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picBtn.BackColor = System.Drawing.Color.FromArgb(CType(CType(27, Byte), Integer), CType(CType(160, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.picBtn.Image = CType(resources.GetObject("picBtn.Image"), System.Drawing.Image)
        Me.picBtn.Location = New System.Drawing.Point(0, 0)
        Me.picBtn.Name = "picBtn"
        Me.picBtn.Size = New System.Drawing.Size(149, 136)
        Me.picBtn.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picBtn.Visible = False
        '
        'lblExtraText
        '
        Me.lblExtraText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblExtraText.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lblExtraText.ForeColor = System.Drawing.Color.White
        Me.lblExtraText.Location = New System.Drawing.Point(8, 45)
        Me.lblExtraText.Name = "lblExtraText"
        Me.lblExtraText.Size = New System.Drawing.Size(128, 44)
        Me.lblExtraText.Text = "Lg"
        Me.lblExtraText.Visible = False
        '
        'mButton
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Blue
        Me.Controls.Add(Me.lblExtraText)
        Me.Controls.Add(Me.lblCaption)
        Me.Controls.Add(Me.picBtn)
        Me.Name = "mButton"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents picBtn As System.Windows.Forms.PictureBox
    Friend WithEvents lblExtraText As System.Windows.Forms.Label

End Class
