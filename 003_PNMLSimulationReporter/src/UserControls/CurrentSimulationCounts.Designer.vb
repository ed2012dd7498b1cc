Namespace UserControls
Partial Class CurrentSimulationCounts
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private WithEvents lbNow As System.Windows.Forms.Label
    Private WithEvents lbNrCasesGenerated As System.Windows.Forms.Label
    Private WithEvents lbNrCasesCompleted As System.Windows.Forms.Label
    Private WithEvents gbTime As System.Windows.Forms.GroupBox
    Private WithEvents gbGenerated As System.Windows.Forms.GroupBox
    Private WithEvents gbCompleted As System.Windows.Forms.GroupBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.gbTime = New System.Windows.Forms.GroupBox
        Me.lbNow = New System.Windows.Forms.Label
        Me.lbNrCasesCompleted = New System.Windows.Forms.Label
        Me.lbNrCasesGenerated = New System.Windows.Forms.Label
        Me.gbGenerated = New System.Windows.Forms.GroupBox
        Me.gbCompleted = New System.Windows.Forms.GroupBox
        Me.gbTime.SuspendLayout()
        Me.gbGenerated.SuspendLayout()
        Me.gbCompleted.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbTime
        '
        Me.gbTime.Controls.Add(Me.lbNow)
        Me.gbTime.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.gbTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbTime.Location = New System.Drawing.Point(0, 0)
        Me.gbTime.Name = "gbTime"
        Me.gbTime.Size = New System.Drawing.Size(96, 40)
        Me.gbTime.TabIndex = 47
        Me.gbTime.TabStop = False
        Me.gbTime.Text = "time elapsed"
        '
        'lbNow
        '
        Me.lbNow.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbNow.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.lbNow.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbNow.Location = New System.Drawing.Point(8, 16)
        Me.lbNow.Name = "lbNow"
        Me.lbNow.Size = New System.Drawing.Size(80, 16)
        Me.lbNow.TabIndex = 49
        Me.lbNow.Text = "0"
        Me.lbNow.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbNrCasesCompleted
        '
        Me.lbNrCasesCompleted.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbNrCasesCompleted.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.lbNrCasesCompleted.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbNrCasesCompleted.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lbNrCasesCompleted.Location = New System.Drawing.Point(16, 16)
        Me.lbNrCasesCompleted.Name = "lbNrCasesCompleted"
        Me.lbNrCasesCompleted.Size = New System.Drawing.Size(56, 16)
        Me.lbNrCasesCompleted.TabIndex = 53
        Me.lbNrCasesCompleted.Text = "0"
        Me.lbNrCasesCompleted.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbNrCasesGenerated
        '
        Me.lbNrCasesGenerated.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbNrCasesGenerated.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.lbNrCasesGenerated.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbNrCasesGenerated.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lbNrCasesGenerated.Location = New System.Drawing.Point(16, 16)
        Me.lbNrCasesGenerated.Name = "lbNrCasesGenerated"
        Me.lbNrCasesGenerated.Size = New System.Drawing.Size(48, 16)
        Me.lbNrCasesGenerated.TabIndex = 51
        Me.lbNrCasesGenerated.Text = "0"
        Me.lbNrCasesGenerated.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'gbGenerated
        '
        Me.gbGenerated.Controls.Add(Me.lbNrCasesGenerated)
        Me.gbGenerated.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.gbGenerated.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbGenerated.Location = New System.Drawing.Point(104, 0)
        Me.gbGenerated.Name = "gbGenerated"
        Me.gbGenerated.Size = New System.Drawing.Size(80, 40)
        Me.gbGenerated.TabIndex = 50
        Me.gbGenerated.TabStop = False
        Me.gbGenerated.Text = "# generated"
        '
        'gbCompleted
        '
        Me.gbCompleted.Controls.Add(Me.lbNrCasesCompleted)
        Me.gbCompleted.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.gbCompleted.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbCompleted.Location = New System.Drawing.Point(192, 0)
        Me.gbCompleted.Name = "gbCompleted"
        Me.gbCompleted.Size = New System.Drawing.Size(88, 40)
        Me.gbCompleted.TabIndex = 52
        Me.gbCompleted.TabStop = False
        Me.gbCompleted.Text = "# completed"
        '
        'CurrentSimulationCounts
        '
        Me.Controls.Add(Me.gbTime)
        Me.Controls.Add(Me.gbGenerated)
        Me.Controls.Add(Me.gbCompleted)
        Me.Name = "CurrentSimulationCounts"
        Me.Size = New System.Drawing.Size(280, 40)
        Me.gbTime.ResumeLayout(False)
        Me.gbGenerated.ResumeLayout(False)
        Me.gbCompleted.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
