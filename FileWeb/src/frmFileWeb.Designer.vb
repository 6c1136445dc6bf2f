<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFileWeb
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFileWeb))
        Me.NFI = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextSysTray = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FilterStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CtlFileWeb1 = New FileCTLWeb.ctlFileWeb()
        Me.ContextSysTray.SuspendLayout()
        Me.SuspendLayout()
        '
        'NFI
        '
        Me.NFI.ContextMenuStrip = Me.ContextSysTray
        Me.NFI.Icon = CType(resources.GetObject("NFI.Icon"), System.Drawing.Icon)
        Me.NFI.Text = "Peldavan"
        Me.NFI.Visible = True
        '
        'ContextSysTray
        '
        Me.ContextSysTray.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowWindowToolStripMenuItem, Me.FilterStripMenuItem, Me.ExitToolStripMenuItem})
        Me.ContextSysTray.Name = "ContextSysTray"
        Me.ContextSysTray.Size = New System.Drawing.Size(142, 70)
        '
        'ShowWindowToolStripMenuItem
        '
        Me.ShowWindowToolStripMenuItem.Name = "ShowWindowToolStripMenuItem"
        Me.ShowWindowToolStripMenuItem.Size = New System.Drawing.Size(141, 22)
        Me.ShowWindowToolStripMenuItem.Text = "Open Peldavan"
        '
        'FilterStripMenuItem
        '
        Me.FilterStripMenuItem.Name = "FilterStripMenuItem"
        Me.FilterStripMenuItem.Size = New System.Drawing.Size(141, 22)
        Me.FilterStripMenuItem.Text = "Preferences"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(141, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'CtlFileWeb1
        '
        Me.CtlFileWeb1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CtlFileWeb1.Location = New System.Drawing.Point(0, 0)
        Me.CtlFileWeb1.Name = "CtlFileWeb1"
        Me.CtlFileWeb1.Size = New System.Drawing.Size(944, 692)
        Me.CtlFileWeb1.TabIndex = 2
        '
        'frmFileWeb
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(944, 692)
        Me.Controls.Add(Me.CtlFileWeb1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmFileWeb"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Peldavan"
        Me.ContextSysTray.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents NFI As System.Windows.Forms.NotifyIcon
    Friend WithEvents ContextSysTray As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ShowWindowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CtlFileWeb1 As FileCTLWeb.ctlFileWeb
    Friend WithEvents FilterStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
