<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TListView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.Title = New System.Windows.Forms.Label()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.pnlFill = New System.Windows.Forms.Panel()
        Me.scLists = New System.Windows.Forms.SplitContainer()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.DataLeft = New System.Windows.Forms.DataGridView()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.LeftTitle = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.DataRight = New System.Windows.Forms.DataGridView()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.RightTitle = New System.Windows.Forms.Label()
        Me.Panel8.SuspendLayout()
        Me.pnlFill.SuspendLayout()
        CType(Me.scLists, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scLists.Panel1.SuspendLayout()
        Me.scLists.Panel2.SuspendLayout()
        Me.scLists.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.DataLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel6.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me.DataRight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel8
        '
        Me.Panel8.Controls.Add(Me.Title)
        Me.Panel8.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel8.Location = New System.Drawing.Point(0, 0)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(376, 24)
        Me.Panel8.TabIndex = 4
        '
        'Title
        '
        Me.Title.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Title.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Title.Location = New System.Drawing.Point(0, 0)
        Me.Title.Name = "Title"
        Me.Title.Size = New System.Drawing.Size(376, 24)
        Me.Title.TabIndex = 1
        Me.Title.Text = "000.003.432.123"
        Me.Title.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlBottom
        '
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 310)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(376, 24)
        Me.pnlBottom.TabIndex = 5
        '
        'pnlFill
        '
        Me.pnlFill.Controls.Add(Me.scLists)
        Me.pnlFill.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlFill.Location = New System.Drawing.Point(0, 24)
        Me.pnlFill.Name = "pnlFill"
        Me.pnlFill.Size = New System.Drawing.Size(376, 286)
        Me.pnlFill.TabIndex = 6
        '
        'scLists
        '
        Me.scLists.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scLists.Location = New System.Drawing.Point(0, 0)
        Me.scLists.Name = "scLists"
        '
        'scLists.Panel1
        '
        Me.scLists.Panel1.Controls.Add(Me.Panel2)
        Me.scLists.Panel1.Controls.Add(Me.Panel4)
        Me.scLists.Panel1.Controls.Add(Me.Panel6)
        '
        'scLists.Panel2
        '
        Me.scLists.Panel2.Controls.Add(Me.Panel3)
        Me.scLists.Panel2.Controls.Add(Me.Panel5)
        Me.scLists.Panel2.Controls.Add(Me.Panel1)
        Me.scLists.Size = New System.Drawing.Size(376, 286)
        Me.scLists.SplitterDistance = 179
        Me.scLists.SplitterWidth = 8
        Me.scLists.TabIndex = 0
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.DataLeft)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 25)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(179, 237)
        Me.Panel2.TabIndex = 2
        '
        'DataLeft
        '
        Me.DataLeft.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataLeft.Location = New System.Drawing.Point(0, 0)
        Me.DataLeft.Name = "DataLeft"
        Me.DataLeft.Size = New System.Drawing.Size(179, 237)
        Me.DataLeft.TabIndex = 0
        '
        'Panel4
        '
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel4.Location = New System.Drawing.Point(0, 262)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(179, 24)
        Me.Panel4.TabIndex = 3
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.LeftTitle)
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel6.Location = New System.Drawing.Point(0, 0)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(179, 25)
        Me.Panel6.TabIndex = 4
        '
        'LeftTitle
        '
        Me.LeftTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LeftTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LeftTitle.Location = New System.Drawing.Point(0, 0)
        Me.LeftTitle.Name = "LeftTitle"
        Me.LeftTitle.Size = New System.Drawing.Size(179, 25)
        Me.LeftTitle.TabIndex = 0
        Me.LeftTitle.Text = "Soll"
        Me.LeftTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.DataRight)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(0, 25)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(189, 237)
        Me.Panel3.TabIndex = 2
        '
        'DataRight
        '
        Me.DataRight.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataRight.Location = New System.Drawing.Point(0, 0)
        Me.DataRight.Name = "DataRight"
        Me.DataRight.Size = New System.Drawing.Size(189, 237)
        Me.DataRight.TabIndex = 1
        '
        'Panel5
        '
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel5.Location = New System.Drawing.Point(0, 262)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(189, 24)
        Me.Panel5.TabIndex = 3
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.RightTitle)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(189, 25)
        Me.Panel1.TabIndex = 1
        '
        'RightTitle
        '
        Me.RightTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RightTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RightTitle.Location = New System.Drawing.Point(0, 0)
        Me.RightTitle.Name = "RightTitle"
        Me.RightTitle.Size = New System.Drawing.Size(189, 25)
        Me.RightTitle.TabIndex = 1
        Me.RightTitle.Text = "Haben"
        Me.RightTitle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TListView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlFill)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.Panel8)
        Me.Name = "TListView"
        Me.Size = New System.Drawing.Size(376, 334)
        Me.Panel8.ResumeLayout(False)
        Me.pnlFill.ResumeLayout(False)
        Me.scLists.Panel1.ResumeLayout(False)
        Me.scLists.Panel2.ResumeLayout(False)
        CType(Me.scLists, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scLists.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        CType(Me.DataLeft, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel6.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        CType(Me.DataRight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Panel8 As Panel
    Public WithEvents Title As Label
    Friend WithEvents pnlBottom As Panel
    Friend WithEvents pnlFill As Panel
    Friend WithEvents scLists As SplitContainer
    Friend WithEvents Panel2 As Panel
    Public WithEvents DataLeft As DataGridView
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel6 As Panel
    Public WithEvents LeftTitle As Label
    Friend WithEvents Panel3 As Panel
    Public WithEvents DataRight As DataGridView
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Panel1 As Panel
    Public WithEvents RightTitle As Label


End Class
