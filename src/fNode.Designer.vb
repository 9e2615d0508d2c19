<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class fNode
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lCounter = New System.Windows.Forms.Label()
        Me.lstFeedback = New System.Windows.Forms.ListBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lCounter)
        Me.GroupBox1.Controls.Add(Me.lstFeedback)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(320, 277)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'lCounter
        '
        Me.lCounter.AutoSize = True
        Me.lCounter.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lCounter.Location = New System.Drawing.Point(6, 18)
        Me.lCounter.Name = "lCounter"
        Me.lCounter.Size = New System.Drawing.Size(104, 13)
        Me.lCounter.TabIndex = 19
        Me.lCounter.Text = "System feedback"
        '
        'lstFeedback
        '
        Me.lstFeedback.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lstFeedback.FormattingEnabled = True
        Me.lstFeedback.IntegralHeight = False
        Me.lstFeedback.Location = New System.Drawing.Point(3, 46)
        Me.lstFeedback.Name = "lstFeedback"
        Me.lstFeedback.Size = New System.Drawing.Size(314, 228)
        Me.lstFeedback.TabIndex = 18
        '
        'fNode
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(3, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(344, 300)
        Me.Controls.Add(Me.GroupBox1)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fNode"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Maestro"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents lstFeedback As ListBox
    Friend WithEvents lCounter As Label
End Class
