<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
  Partial Class InstallerForm
    Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()>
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
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(InstallerForm))
    Me.Panel1 = New System.Windows.Forms.Panel()
    Me.ProgressBarMain = New System.Windows.Forms.ProgressBar()
    Me.Panel2 = New System.Windows.Forms.Panel()
    Me.lInfo = New System.Windows.Forms.Label()
    Me.pBottom = New System.Windows.Forms.Panel()
    Me.lError = New System.Windows.Forms.Label()
    Me.pbError = New System.Windows.Forms.PictureBox()
    Me.Panel4 = New System.Windows.Forms.Panel()
    Me.bBottomBottom = New System.Windows.Forms.Panel()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.Panel1.SuspendLayout()
    Me.Panel2.SuspendLayout()
    Me.pBottom.SuspendLayout()
    CType(Me.pbError, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.bBottomBottom.SuspendLayout()
    Me.SuspendLayout()
    '
    'Panel1
    '
    Me.Panel1.Controls.Add(Me.ProgressBarMain)
    Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
    Me.Panel1.Location = New System.Drawing.Point(0, 71)
    Me.Panel1.Name = "Panel1"
    Me.Panel1.Padding = New System.Windows.Forms.Padding(20, 0, 20, 0)
    Me.Panel1.Size = New System.Drawing.Size(579, 47)
    Me.Panel1.TabIndex = 0
    '
    'ProgressBarMain
    '
    Me.ProgressBarMain.Dock = System.Windows.Forms.DockStyle.Top
    Me.ProgressBarMain.Location = New System.Drawing.Point(20, 0)
    Me.ProgressBarMain.MarqueeAnimationSpeed = 10
    Me.ProgressBarMain.Name = "ProgressBarMain"
    Me.ProgressBarMain.Size = New System.Drawing.Size(539, 37)
    Me.ProgressBarMain.Style = System.Windows.Forms.ProgressBarStyle.Marquee
    Me.ProgressBarMain.TabIndex = 0
    Me.ProgressBarMain.Value = 10
    '
    'Panel2
    '
    Me.Panel2.Controls.Add(Me.lInfo)
    Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
    Me.Panel2.Location = New System.Drawing.Point(0, 0)
    Me.Panel2.Name = "Panel2"
    Me.Panel2.Padding = New System.Windows.Forms.Padding(20, 0, 20, 0)
    Me.Panel2.Size = New System.Drawing.Size(579, 71)
    Me.Panel2.TabIndex = 1
    '
    'lInfo
    '
    Me.lInfo.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lInfo.Location = New System.Drawing.Point(20, 0)
    Me.lInfo.Name = "lInfo"
    Me.lInfo.Size = New System.Drawing.Size(539, 71)
    Me.lInfo.TabIndex = 0
    Me.lInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'pBottom
    '
    Me.pBottom.BackColor = System.Drawing.SystemColors.ControlLight
    Me.pBottom.Controls.Add(Me.lError)
    Me.pBottom.Controls.Add(Me.pbError)
    Me.pBottom.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pBottom.Location = New System.Drawing.Point(0, 131)
    Me.pBottom.Name = "pBottom"
    Me.pBottom.Padding = New System.Windows.Forms.Padding(12, 8, 12, 6)
    Me.pBottom.Size = New System.Drawing.Size(579, 48)
    Me.pBottom.TabIndex = 2
    '
    'lError
    '
    Me.lError.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lError.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lError.ForeColor = System.Drawing.Color.SlateGray
    Me.lError.Location = New System.Drawing.Point(66, 8)
    Me.lError.Name = "lError"
    Me.lError.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
    Me.lError.Size = New System.Drawing.Size(501, 34)
    Me.lError.TabIndex = 0
    Me.lError.Text = "Error" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "gg"
    Me.lError.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.lError.Visible = False
    '
    'pbError
    '
    Me.pbError.Dock = System.Windows.Forms.DockStyle.Left
    Me.pbError.Image = Global.IxreLin.My.Resources.Resources.warning
    Me.pbError.InitialImage = Nothing
    Me.pbError.Location = New System.Drawing.Point(12, 8)
    Me.pbError.Margin = New System.Windows.Forms.Padding(0)
    Me.pbError.Name = "pbError"
    Me.pbError.Size = New System.Drawing.Size(54, 34)
    Me.pbError.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
    Me.pbError.TabIndex = 1
    Me.pbError.TabStop = False
    Me.pbError.Visible = False
    '
    'Panel4
    '
    Me.Panel4.BackColor = System.Drawing.SystemColors.ControlDark
    Me.Panel4.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.Panel4.Location = New System.Drawing.Point(0, 130)
    Me.Panel4.Name = "Panel4"
    Me.Panel4.Size = New System.Drawing.Size(579, 1)
    Me.Panel4.TabIndex = 3
    '
    'bBottomBottom
    '
    Me.bBottomBottom.BackColor = System.Drawing.SystemColors.ControlLight
    Me.bBottomBottom.Controls.Add(Me.Label1)
    Me.bBottomBottom.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.bBottomBottom.Location = New System.Drawing.Point(0, 179)
    Me.bBottomBottom.Margin = New System.Windows.Forms.Padding(0)
    Me.bBottomBottom.Name = "bBottomBottom"
    Me.bBottomBottom.Size = New System.Drawing.Size(579, 32)
    Me.bBottomBottom.TabIndex = 4
    '
    'Label1
    '
    Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label1.ForeColor = System.Drawing.SystemColors.GrayText
    Me.Label1.Location = New System.Drawing.Point(0, 0)
    Me.Label1.Margin = New System.Windows.Forms.Padding(0)
    Me.Label1.Name = "Label1"
    Me.Label1.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
    Me.Label1.Size = New System.Drawing.Size(579, 32)
    Me.Label1.TabIndex = 1
    Me.Label1.Text = "Sample Vendor Ltd. - www.vendor.example"
    Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'InstallerForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
    Me.ClientSize = New System.Drawing.Size(579, 211)
    Me.Controls.Add(Me.Panel4)
    Me.Controls.Add(Me.pBottom)
    Me.Controls.Add(Me.Panel1)
    Me.Controls.Add(Me.Panel2)
    Me.Controls.Add(Me.bBottomBottom)
    Me.DoubleBuffered = True
    Me.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Margin = New System.Windows.Forms.Padding(4)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(500, 250)
    Me.Name = "InstallerForm"
    Me.Text = "LORDARIA Installer"
    Me.Panel1.ResumeLayout(False)
    Me.Panel2.ResumeLayout(False)
    Me.pBottom.ResumeLayout(False)
    CType(Me.pbError, System.ComponentModel.ISupportInitialize).EndInit()
    Me.bBottomBottom.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents ProgressBarMain As ProgressBar
  Friend WithEvents lInfo As Label
  Friend WithEvents Panel1 As Panel
  Friend WithEvents Panel2 As Panel
  Friend WithEvents pBottom As Panel
  Friend WithEvents Panel4 As Panel
  Friend WithEvents lError As Label
  Friend WithEvents pbError As PictureBox
  Friend WithEvents bBottomBottom As Panel
  Friend WithEvents Label1 As Label
End Class
