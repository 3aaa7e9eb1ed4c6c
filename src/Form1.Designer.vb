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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents lvwWorkObjects As System.Windows.Forms.ListView
    Friend WithEvents btnPerformCleanup As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.lvwWorkObjects = New System.Windows.Forms.ListView
        Me.btnPerformCleanup = New System.Windows.Forms.Button
        Me.btnExit = New System.Windows.Forms.Button
        Me.txtLog = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'lvwWorkObjects
        '
        Me.lvwWorkObjects.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lvwWorkObjects.CheckBoxes = True
        Me.lvwWorkObjects.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwWorkObjects.Location = New System.Drawing.Point(8, 8)
        Me.lvwWorkObjects.Name = "lvwWorkObjects"
        Me.lvwWorkObjects.Size = New System.Drawing.Size(296, 88)
        Me.lvwWorkObjects.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvwWorkObjects.TabIndex = 2
        Me.lvwWorkObjects.View = System.Windows.Forms.View.Details
        '
        'btnPerformCleanup
        '
        Me.btnPerformCleanup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.btnPerformCleanup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPerformCleanup.Location = New System.Drawing.Point(8, 168)
        Me.btnPerformCleanup.Name = "btnPerformCleanup"
        Me.btnPerformCleanup.Size = New System.Drawing.Size(296, 24)
        Me.btnPerformCleanup.TabIndex = 0
        Me.btnPerformCleanup.Text = "Perform Cleanup"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.btnExit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(8, 200)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(296, 24)
        Me.btnExit.TabIndex = 1
        Me.btnExit.Text = "E&xit"
        '
        'txtLog
        '
        Me.txtLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtLog.Location = New System.Drawing.Point(8, 104)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(296, 56)
        Me.txtLog.TabIndex = 3
        Me.txtLog.TabStop = False
        Me.txtLog.Text = ""
        '
        'Form1
        '
        Me.AcceptButton = Me.btnPerformCleanup
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnExit
        Me.ClientSize = New System.Drawing.Size(312, 229)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnPerformCleanup)
        Me.Controls.Add(Me.lvwWorkObjects)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(320, 256)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Work Object Cleanup"
        Me.ResumeLayout(False)

    End Sub

End Class
