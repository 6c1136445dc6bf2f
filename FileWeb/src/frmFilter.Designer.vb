<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFilter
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFilter))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.RadioBtnSyncAll = New System.Windows.Forms.RadioButton()
        Me.RadioBtnSyncCertain = New System.Windows.Forms.RadioButton()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.chkMusic = New System.Windows.Forms.CheckBox()
        Me.chkMovie = New System.Windows.Forms.CheckBox()
        Me.chkOther = New System.Windows.Forms.CheckBox()
        Me.LVCustom = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chkPhoto = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rdTurnOffNotify = New System.Windows.Forms.RadioButton()
        Me.rdTurnOnNotify = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(165, 451)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 28)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "Ok"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(259, 451)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 28)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(9, 9)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(238, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Select the file types to sync with Peldavan"
        '
        'RadioBtnSyncAll
        '
        Me.RadioBtnSyncAll.AutoSize = True
        Me.RadioBtnSyncAll.Checked = True
        Me.RadioBtnSyncAll.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioBtnSyncAll.Location = New System.Drawing.Point(24, 38)
        Me.RadioBtnSyncAll.Margin = New System.Windows.Forms.Padding(4)
        Me.RadioBtnSyncAll.Name = "RadioBtnSyncAll"
        Me.RadioBtnSyncAll.Size = New System.Drawing.Size(129, 20)
        Me.RadioBtnSyncAll.TabIndex = 6
        Me.RadioBtnSyncAll.TabStop = True
        Me.RadioBtnSyncAll.Text = "Sync all file types"
        Me.RadioBtnSyncAll.UseVisualStyleBackColor = True
        '
        'RadioBtnSyncCertain
        '
        Me.RadioBtnSyncCertain.AutoSize = True
        Me.RadioBtnSyncCertain.Location = New System.Drawing.Point(24, 71)
        Me.RadioBtnSyncCertain.Margin = New System.Windows.Forms.Padding(4)
        Me.RadioBtnSyncCertain.Name = "RadioBtnSyncCertain"
        Me.RadioBtnSyncCertain.Size = New System.Drawing.Size(195, 20)
        Me.RadioBtnSyncCertain.TabIndex = 7
        Me.RadioBtnSyncCertain.Text = "Do not sync certain file types"
        Me.RadioBtnSyncCertain.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Enabled = False
        Me.btnAdd.Location = New System.Drawing.Point(42, 274)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(84, 28)
        Me.btnAdd.TabIndex = 9
        Me.btnAdd.Text = "Add"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnRemove
        '
        Me.btnRemove.Enabled = False
        Me.btnRemove.Location = New System.Drawing.Point(162, 274)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(84, 28)
        Me.btnRemove.TabIndex = 10
        Me.btnRemove.Text = "Remove"
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'chkMusic
        '
        Me.chkMusic.AutoSize = True
        Me.chkMusic.Location = New System.Drawing.Point(14, 23)
        Me.chkMusic.Name = "chkMusic"
        Me.chkMusic.Size = New System.Drawing.Size(200, 20)
        Me.chkMusic.TabIndex = 15
        Me.chkMusic.Text = "Do not sync music/audio files"
        Me.chkMusic.UseVisualStyleBackColor = True
        '
        'chkMovie
        '
        Me.chkMovie.AutoSize = True
        Me.chkMovie.Location = New System.Drawing.Point(14, 49)
        Me.chkMovie.Name = "chkMovie"
        Me.chkMovie.Size = New System.Drawing.Size(202, 20)
        Me.chkMovie.TabIndex = 16
        Me.chkMovie.Text = "Do not sync movie/video files"
        Me.chkMovie.UseVisualStyleBackColor = True
        '
        'chkOther
        '
        Me.chkOther.AutoSize = True
        Me.chkOther.Location = New System.Drawing.Point(14, 101)
        Me.chkOther.Name = "chkOther"
        Me.chkOther.Size = New System.Drawing.Size(157, 20)
        Me.chkOther.TabIndex = 17
        Me.chkOther.Text = "Do not sync other files"
        Me.chkOther.UseVisualStyleBackColor = True
        '
        'LVCustom
        '
        Me.LVCustom.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.LVCustom.Enabled = False
        Me.LVCustom.FullRowSelect = True
        Me.LVCustom.Location = New System.Drawing.Point(42, 150)
        Me.LVCustom.Name = "LVCustom"
        Me.LVCustom.Size = New System.Drawing.Size(207, 115)
        Me.LVCustom.TabIndex = 18
        Me.LVCustom.UseCompatibleStateImageBehavior = False
        Me.LVCustom.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Type"
        '
        'chkPhoto
        '
        Me.chkPhoto.AutoSize = True
        Me.chkPhoto.Location = New System.Drawing.Point(14, 75)
        Me.chkPhoto.Name = "chkPhoto"
        Me.chkPhoto.Size = New System.Drawing.Size(203, 20)
        Me.chkPhoto.TabIndex = 21
        Me.chkPhoto.Text = "Do not sync photo/image files"
        Me.chkPhoto.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.LVCustom)
        Me.GroupBox1.Controls.Add(Me.chkPhoto)
        Me.GroupBox1.Controls.Add(Me.chkMusic)
        Me.GroupBox1.Controls.Add(Me.chkMovie)
        Me.GroupBox1.Controls.Add(Me.btnRemove)
        Me.GroupBox1.Controls.Add(Me.chkOther)
        Me.GroupBox1.Controls.Add(Me.btnAdd)
        Me.GroupBox1.Enabled = False
        Me.GroupBox1.Location = New System.Drawing.Point(25, 98)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(286, 310)
        Me.GroupBox1.TabIndex = 22
        Me.GroupBox1.TabStop = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(36, 127)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(164, 16)
        Me.Label2.TabIndex = 22
        Me.Label2.Text = "(add up to 20 types below)"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Location = New System.Drawing.Point(2, 1)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(345, 443)
        Me.TabControl1.TabIndex = 23
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.GroupBox1)
        Me.TabPage2.Controls.Add(Me.RadioBtnSyncCertain)
        Me.TabPage2.Controls.Add(Me.RadioBtnSyncAll)
        Me.TabPage2.Controls.Add(Me.Label1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 25)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(337, 414)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "File Types"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox2)
        Me.TabPage1.Location = New System.Drawing.Point(4, 25)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(337, 414)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Notifications"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rdTurnOffNotify)
        Me.GroupBox2.Controls.Add(Me.rdTurnOnNotify)
        Me.GroupBox2.Location = New System.Drawing.Point(10, 20)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(320, 102)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Notifications"
        '
        'rdTurnOffNotify
        '
        Me.rdTurnOffNotify.AutoSize = True
        Me.rdTurnOffNotify.Location = New System.Drawing.Point(9, 58)
        Me.rdTurnOffNotify.Name = "rdTurnOffNotify"
        Me.rdTurnOffNotify.Size = New System.Drawing.Size(226, 20)
        Me.rdTurnOffNotify.TabIndex = 1
        Me.rdTurnOffNotify.Text = "Turn OFF system tray notifications"
        Me.rdTurnOffNotify.UseVisualStyleBackColor = True
        '
        'rdTurnOnNotify
        '
        Me.rdTurnOnNotify.AutoSize = True
        Me.rdTurnOnNotify.Checked = True
        Me.rdTurnOnNotify.Location = New System.Drawing.Point(9, 24)
        Me.rdTurnOnNotify.Name = "rdTurnOnNotify"
        Me.rdTurnOnNotify.Size = New System.Drawing.Size(220, 20)
        Me.rdTurnOnNotify.TabIndex = 0
        Me.rdTurnOnNotify.TabStop = True
        Me.rdTurnOnNotify.Text = "Turn ON system tray notifications"
        Me.rdTurnOnNotify.UseVisualStyleBackColor = True
        '
        'frmFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(355, 486)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFilter"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Peldavan Preferences"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RadioBtnSyncAll As System.Windows.Forms.RadioButton
    Friend WithEvents RadioBtnSyncCertain As System.Windows.Forms.RadioButton
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents chkMusic As System.Windows.Forms.CheckBox
    Friend WithEvents chkMovie As System.Windows.Forms.CheckBox
    Friend WithEvents chkOther As System.Windows.Forms.CheckBox
    Friend WithEvents LVCustom As System.Windows.Forms.ListView
    Friend WithEvents chkPhoto As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents rdTurnOffNotify As System.Windows.Forms.RadioButton
    Friend WithEvents rdTurnOnNotify As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
End Class
