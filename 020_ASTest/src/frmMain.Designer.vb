<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
  Inherits System.Windows.Forms.Form

  'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

  'Wird vom Windows Form-Designer benötigt.
  Private components As System.ComponentModel.IContainer

  'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
  'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
  'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
  Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
  Me.wb = New System.Windows.Forms.WebBrowser()
  Me.Panel1 = New System.Windows.Forms.Panel()
  Me.Panel2 = New System.Windows.Forms.Panel()
  Me.lbl1 = New System.Windows.Forms.Label()
  Me.pb1 = New System.Windows.Forms.PictureBox()
  Me.Panel3 = New System.Windows.Forms.Panel()
  Me.btnRepeat = New System.Windows.Forms.Button()
  Me.lbl2 = New System.Windows.Forms.Label()
  Me.btnClose = New System.Windows.Forms.Button()
  Me.Panel1.SuspendLayout()
  Me.Panel2.SuspendLayout()
  CType(Me.pb1, System.ComponentModel.ISupportInitialize).BeginInit()
  Me.Panel3.SuspendLayout()
  Me.SuspendLayout()
  '
  'wb
  '
  Me.wb.Dock = System.Windows.Forms.DockStyle.Fill
  Me.wb.Location = New System.Drawing.Point(0, 0)
  Me.wb.MinimumSize = New System.Drawing.Size(20, 20)
  Me.wb.Name = "wb"
  Me.wb.ScrollBarsEnabled = False
  Me.wb.Size = New System.Drawing.Size(467, 129)
  Me.wb.TabIndex = 0
  '
  'Panel1
  '
  Me.Panel1.BackColor = System.Drawing.Color.White
  Me.Panel1.Controls.Add(Me.wb)
  Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
  Me.Panel1.Location = New System.Drawing.Point(0, 34)
  Me.Panel1.Name = "Panel1"
  Me.Panel1.Size = New System.Drawing.Size(467, 129)
  Me.Panel1.TabIndex = 65
  '
  'Panel2
  '
  Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
  Me.Panel2.Controls.Add(Me.lbl1)
  Me.Panel2.Controls.Add(Me.pb1)
  Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
  Me.Panel2.Location = New System.Drawing.Point(0, 0)
  Me.Panel2.Name = "Panel2"
  Me.Panel2.Size = New System.Drawing.Size(467, 34)
  Me.Panel2.TabIndex = 66
  '
  'lbl1
  '
  Me.lbl1.AutoSize = True
  Me.lbl1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
  Me.lbl1.Location = New System.Drawing.Point(37, 6)
  Me.lbl1.Name = "lbl1"
  Me.lbl1.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
  Me.lbl1.Size = New System.Drawing.Size(5, 20)
  Me.lbl1.TabIndex = 65
  '
  'pb1
  '
  Me.pb1.Dock = System.Windows.Forms.DockStyle.Left
  Me.pb1.Image = Global.ASTest.My.Resources.Resources.network_server_ok
  Me.pb1.Location = New System.Drawing.Point(0, 0)
  Me.pb1.Name = "pb1"
  Me.pb1.Size = New System.Drawing.Size(32, 32)
  Me.pb1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
  Me.pb1.TabIndex = 64
  Me.pb1.TabStop = False
  '
  'Panel3
  '
  Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
  Me.Panel3.Controls.Add(Me.btnRepeat)
  Me.Panel3.Controls.Add(Me.lbl2)
  Me.Panel3.Controls.Add(Me.btnClose)
  Me.Panel3.Dock = System.Windows.Forms.DockStyle.Bottom
  Me.Panel3.Location = New System.Drawing.Point(0, 163)
  Me.Panel3.Name = "Panel3"
  Me.Panel3.Size = New System.Drawing.Size(467, 34)
  Me.Panel3.TabIndex = 67
  '
  'btnRepeat
  '
  Me.btnRepeat.DialogResult = System.Windows.Forms.DialogResult.Cancel
  Me.btnRepeat.Dock = System.Windows.Forms.DockStyle.Right
  Me.btnRepeat.Location = New System.Drawing.Point(297, 0)
  Me.btnRepeat.Name = "btnRepeat"
  Me.btnRepeat.Size = New System.Drawing.Size(102, 32)
  Me.btnRepeat.TabIndex = 68
  Me.btnRepeat.Text = "&Test wiederholen"
  Me.btnRepeat.UseVisualStyleBackColor = True
  '
  'lbl2
  '
  Me.lbl2.AutoSize = True
  Me.lbl2.BackColor = System.Drawing.SystemColors.Control
  Me.lbl2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
  Me.lbl2.Location = New System.Drawing.Point(3, 8)
  Me.lbl2.Name = "lbl2"
  Me.lbl2.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
  Me.lbl2.Size = New System.Drawing.Size(2, 16)
  Me.lbl2.TabIndex = 66
  Me.lbl2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
  '
  'btnClose
  '
  Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
  Me.btnClose.Dock = System.Windows.Forms.DockStyle.Right
  Me.btnClose.Location = New System.Drawing.Point(399, 0)
  Me.btnClose.Name = "btnClose"
  Me.btnClose.Size = New System.Drawing.Size(66, 32)
  Me.btnClose.TabIndex = 67
  Me.btnClose.Text = "&Beenden"
  Me.btnClose.UseVisualStyleBackColor = True
  '
  'frmMain
  '
  Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
  Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
  Me.BackColor = System.Drawing.SystemColors.Control
  Me.CancelButton = Me.btnClose
  Me.ClientSize = New System.Drawing.Size(467, 197)
  Me.Controls.Add(Me.Panel1)
  Me.Controls.Add(Me.Panel3)
  Me.Controls.Add(Me.Panel2)
  Me.DoubleBuffered = True
  Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
  Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
  Me.MaximizeBox = False
  Me.MinimizeBox = False
  Me.MinimumSize = New System.Drawing.Size(483, 236)
  Me.Name = "frmMain"
  Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
  Me.Text = "frmASTest"
  Me.Panel1.ResumeLayout(False)
  Me.Panel2.ResumeLayout(False)
  Me.Panel2.PerformLayout()
  CType(Me.pb1, System.ComponentModel.ISupportInitialize).EndInit()
  Me.Panel3.ResumeLayout(False)
  Me.Panel3.PerformLayout()
  Me.ResumeLayout(False)

End Sub
  Friend WithEvents wb As System.Windows.Forms.WebBrowser
  Friend WithEvents pb1 As System.Windows.Forms.PictureBox
  Friend WithEvents Panel1 As System.Windows.Forms.Panel
  Friend WithEvents Panel2 As System.Windows.Forms.Panel
  Friend WithEvents Panel3 As System.Windows.Forms.Panel
  Friend WithEvents lbl1 As System.Windows.Forms.Label
  Friend WithEvents lbl2 As System.Windows.Forms.Label
  Friend WithEvents btnClose As System.Windows.Forms.Button
  Friend WithEvents btnRepeat As System.Windows.Forms.Button

End Class
