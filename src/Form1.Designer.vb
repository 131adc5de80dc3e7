<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.picSketch = New System.Windows.Forms.PictureBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.panelOptions = New System.Windows.Forms.Panel()
        Me.lblCloseMenu = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnArrows = New System.Windows.Forms.Button()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.TimerStart = New System.Windows.Forms.Timer()
        Me.PanelText = New System.Windows.Forms.Panel()
        Me.cboText = New System.Windows.Forms.ComboBox()
        Me.Texlabel1 = New System.Windows.Forms.Label()
        Me.picTools = New System.Windows.Forms.PictureBox()
        Me.mySIP = New pelrito.pelritoSIPControl()
        Me.panelOptions.SuspendLayout()
        Me.PanelText.SuspendLayout()
        Me.SuspendLayout()
        '
        'picSketch
        '
        Me.picSketch.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picSketch.BackColor = System.Drawing.Color.Silver
        Me.picSketch.Enabled = False
        Me.picSketch.Location = New System.Drawing.Point(0, 0)
        Me.picSketch.Name = "picSketch"
        Me.picSketch.Size = New System.Drawing.Size(240, 294)
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnSave.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnSave.ForeColor = System.Drawing.Color.White
        Me.btnSave.Location = New System.Drawing.Point(-2, 92)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(119, 35)
        Me.btnSave.TabIndex = 1
        Me.btnSave.Text = "Save"
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnClose.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnClose.ForeColor = System.Drawing.Color.White
        Me.btnClose.Location = New System.Drawing.Point(-1, 126)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(118, 36)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "Cancel"
        '
        'panelOptions
        '
        Me.panelOptions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panelOptions.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.panelOptions.Controls.Add(Me.lblCloseMenu)
        Me.panelOptions.Controls.Add(Me.Label1)
        Me.panelOptions.Controls.Add(Me.btnClose)
        Me.panelOptions.Controls.Add(Me.btnSave)
        Me.panelOptions.Controls.Add(Me.btnArrows)
        Me.panelOptions.Controls.Add(Me.btnClear)
        Me.panelOptions.Location = New System.Drawing.Point(125, 90)
        Me.panelOptions.Name = "panelOptions"
        Me.panelOptions.Size = New System.Drawing.Size(116, 162)
        Me.panelOptions.Visible = False
        '
        'lblCloseMenu
        '
        Me.lblCloseMenu.ForeColor = System.Drawing.Color.White
        Me.lblCloseMenu.Location = New System.Drawing.Point(100, 4)
        Me.lblCloseMenu.Name = "lblCloseMenu"
        Me.lblCloseMenu.Size = New System.Drawing.Size(27, 16)
        Me.lblCloseMenu.Text = "X"
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(0, 4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(92, 16)
        Me.Label1.Text = "Sketch Options"
        '
        'btnArrows
        '
        Me.btnArrows.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnArrows.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnArrows.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnArrows.ForeColor = System.Drawing.Color.White
        Me.btnArrows.Location = New System.Drawing.Point(-1, 57)
        Me.btnArrows.Name = "btnArrows"
        Me.btnArrows.Size = New System.Drawing.Size(118, 36)
        Me.btnArrows.TabIndex = 5
        Me.btnArrows.Text = "Mode:Free"
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnClear.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnClear.ForeColor = System.Drawing.Color.White
        Me.btnClear.Location = New System.Drawing.Point(-2, 22)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(118, 36)
        Me.btnClear.TabIndex = 3
        Me.btnClear.Text = "Clear"
        '
        'TimerStart
        '
        '
        'PanelText
        '
        Me.PanelText.BackColor = System.Drawing.Color.White
        Me.PanelText.Controls.Add(Me.cboText)
        Me.PanelText.Controls.Add(Me.Texlabel1)
        Me.PanelText.Location = New System.Drawing.Point(0, 1)
        Me.PanelText.Name = "PanelText"
        Me.PanelText.Size = New System.Drawing.Size(237, 33)
        Me.PanelText.Visible = False
        '
        'cboText
        '
        Me.cboText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboText.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.cboText.Location = New System.Drawing.Point(45, 3)
        Me.cboText.Name = "cboText"
        Me.cboText.Size = New System.Drawing.Size(185, 27)
        Me.cboText.TabIndex = 3
        '
        'Texlabel1
        '
        Me.Texlabel1.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Texlabel1.Location = New System.Drawing.Point(3, 6)
        Me.Texlabel1.Name = "Texlabel1"
        Me.Texlabel1.Size = New System.Drawing.Size(38, 20)
        Me.Texlabel1.Text = "Text"
        '
        'picTools
        '
        Me.picTools.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picTools.Image = CType(resources.GetObject("picTools.Image"), System.Drawing.Image)
        Me.picTools.Location = New System.Drawing.Point(199, 252)
        Me.picTools.Name = "picTools"
        Me.picTools.Size = New System.Drawing.Size(42, 42)
        Me.picTools.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'mySIP
        '
        Me.mySIP.Location = New System.Drawing.Point(40, 96)
        Me.mySIP.Name = "mySIP"
        Me.mySIP.Size = New System.Drawing.Size(66, 70)
        Me.mySIP.TabIndex = 4
        Me.mySIP.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.ControlBox = False
        Me.Controls.Add(Me.mySIP)
        Me.Controls.Add(Me.picTools)
        Me.Controls.Add(Me.PanelText)
        Me.Controls.Add(Me.panelOptions)
        Me.Controls.Add(Me.picSketch)
        Me.KeyPreview = True
        Me.Name = "Form1"
        Me.Text = "K-sketch"
        Me.panelOptions.ResumeLayout(False)
        Me.PanelText.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picSketch As System.Windows.Forms.PictureBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents panelOptions As System.Windows.Forms.Panel
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TimerStart As System.Windows.Forms.Timer
    Friend WithEvents btnArrows As System.Windows.Forms.Button
    Friend WithEvents lblCloseMenu As System.Windows.Forms.Label
    Friend WithEvents PanelText As System.Windows.Forms.Panel
    Friend WithEvents Texlabel1 As System.Windows.Forms.Label
    Friend WithEvents cboText As System.Windows.Forms.ComboBox
    Friend WithEvents picTools As System.Windows.Forms.PictureBox
    Friend WithEvents mySIP As pelrito.pelritoSIPControl

End Class
