Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.Container

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents CloseBox As System.Windows.Forms.PictureBox
    Friend WithEvents MinBox As System.Windows.Forms.PictureBox
    Friend WithEvents MaxBox As System.Windows.Forms.PictureBox
    Friend WithEvents MiniMax As System.Windows.Forms.PictureBox
    Friend WithEvents MiniMin As System.Windows.Forms.PictureBox
    Friend WithEvents MiniClose As System.Windows.Forms.PictureBox
    Friend WithEvents ResizeTimer As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.CloseBox = New System.Windows.Forms.PictureBox
        Me.MinBox = New System.Windows.Forms.PictureBox
        Me.MaxBox = New System.Windows.Forms.PictureBox
        Me.MiniMax = New System.Windows.Forms.PictureBox
        Me.MiniMin = New System.Windows.Forms.PictureBox
        Me.MiniClose = New System.Windows.Forms.PictureBox
        Me.ResizeTimer = New System.Timers.Timer
        CType(Me.ResizeTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CloseBox
        '
        Me.CloseBox.BackColor = System.Drawing.Color.Transparent
        Me.CloseBox.Image = CType(resources.GetObject("CloseBox.Image"), System.Drawing.Image)
        Me.CloseBox.Location = New System.Drawing.Point(6, 4)
        Me.CloseBox.Name = "CloseBox"
        Me.CloseBox.Size = New System.Drawing.Size(16, 16)
        Me.CloseBox.TabIndex = 7
        Me.CloseBox.TabStop = False
        '
        'MinBox
        '
        Me.MinBox.BackColor = System.Drawing.Color.Transparent
        Me.MinBox.Image = CType(resources.GetObject("MinBox.Image"), System.Drawing.Image)
        Me.MinBox.Location = New System.Drawing.Point(27, 4)
        Me.MinBox.Name = "MinBox"
        Me.MinBox.Size = New System.Drawing.Size(16, 16)
        Me.MinBox.TabIndex = 8
        Me.MinBox.TabStop = False
        '
        'MaxBox
        '
        Me.MaxBox.BackColor = System.Drawing.Color.Transparent
        Me.MaxBox.Image = CType(resources.GetObject("MaxBox.Image"), System.Drawing.Image)
        Me.MaxBox.Location = New System.Drawing.Point(48, 4)
        Me.MaxBox.Name = "MaxBox"
        Me.MaxBox.Size = New System.Drawing.Size(16, 16)
        Me.MaxBox.TabIndex = 9
        Me.MaxBox.TabStop = False
        '
        'MiniMax
        '
        Me.MiniMax.Image = CType(resources.GetObject("MiniMax.Image"), System.Drawing.Image)
        Me.MiniMax.Location = New System.Drawing.Point(6, 7)
        Me.MiniMax.Name = "MiniMax"
        Me.MiniMax.Size = New System.Drawing.Size(12, 12)
        Me.MiniMax.TabIndex = 10
        Me.MiniMax.TabStop = False
        Me.MiniMax.Visible = False
        '
        'MiniMin
        '
        Me.MiniMin.Image = CType(resources.GetObject("MiniMin.Image"), System.Drawing.Image)
        Me.MiniMin.Location = New System.Drawing.Point(6, 24)
        Me.MiniMin.Name = "MiniMin"
        Me.MiniMin.Size = New System.Drawing.Size(12, 12)
        Me.MiniMin.TabIndex = 11
        Me.MiniMin.TabStop = False
        Me.MiniMin.Visible = False
        '
        'MiniClose
        '
        Me.MiniClose.Image = CType(resources.GetObject("MiniClose.Image"), System.Drawing.Image)
        Me.MiniClose.Location = New System.Drawing.Point(6, 41)
        Me.MiniClose.Name = "MiniClose"
        Me.MiniClose.Size = New System.Drawing.Size(12, 12)
        Me.MiniClose.TabIndex = 12
        Me.MiniClose.TabStop = False
        Me.MiniClose.Visible = False
        '
        'ResizeTimer
        '
        Me.ResizeTimer.Enabled = True
        Me.ResizeTimer.Interval = 15
        Me.ResizeTimer.SynchronizingObject = Me
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(194, 104)
        Me.ControlBox = False
        Me.Controls.Add(Me.MiniClose)
        Me.Controls.Add(Me.MiniMin)
        Me.Controls.Add(Me.MiniMax)
        Me.Controls.Add(Me.MaxBox)
        Me.Controls.Add(Me.MinBox)
        Me.Controls.Add(Me.CloseBox)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.ShowInTaskbar = False
        Me.Text = "iTunes"
        CType(Me.ResizeTimer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
