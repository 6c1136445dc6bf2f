<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLogin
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLogin))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PanelLogin = New System.Windows.Forms.Panel()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lblPwdFormat = New System.Windows.Forms.Label()
        Me.lblEmailFormatted = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblEmail = New System.Windows.Forms.Label()
        Me.txtPwd = New System.Windows.Forms.TextBox()
        Me.btnLogin = New System.Windows.Forms.Button()
        Me.lblPwd = New System.Windows.Forms.Label()
        Me.lblInvalid = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lnklblSignUp = New System.Windows.Forms.LinkLabel()
        Me.lnklblForgotPwd = New System.Windows.Forms.LinkLabel()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.PanelSignup = New System.Windows.Forms.Panel()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblPwdFormat2 = New System.Windows.Forms.Label()
        Me.lblEmailFormatted2 = New System.Windows.Forms.Label()
        Me.lblCloud = New System.Windows.Forms.Label()
        Me.lblPwd2 = New System.Windows.Forms.Label()
        Me.lblEmail2 = New System.Windows.Forms.Label()
        Me.lblLast = New System.Windows.Forms.Label()
        Me.lblFirst = New System.Windows.Forms.Label()
        Me.lblAccountExists = New System.Windows.Forms.Label()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.cmbCloud = New System.Windows.Forms.ComboBox()
        Me.btnSignup = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPwd2 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtFirst = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtLast = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxtEmail2 = New System.Windows.Forms.TextBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.PanelLogin.SuspendLayout()
        Me.PanelSignup.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(51, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(295, 83)
        Me.PictureBox1.TabIndex = 23
        Me.PictureBox1.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(648, 83)
        Me.Panel1.TabIndex = 27
        '
        'PanelLogin
        '
        Me.PanelLogin.BackColor = System.Drawing.Color.Transparent
        Me.PanelLogin.Controls.Add(Me.Label10)
        Me.PanelLogin.Controls.Add(Me.Label9)
        Me.PanelLogin.Controls.Add(Me.lblPwdFormat)
        Me.PanelLogin.Controls.Add(Me.lblEmailFormatted)
        Me.PanelLogin.Controls.Add(Me.Label1)
        Me.PanelLogin.Controls.Add(Me.lblEmail)
        Me.PanelLogin.Controls.Add(Me.txtPwd)
        Me.PanelLogin.Controls.Add(Me.btnLogin)
        Me.PanelLogin.Controls.Add(Me.lblPwd)
        Me.PanelLogin.Controls.Add(Me.lblInvalid)
        Me.PanelLogin.Controls.Add(Me.Label2)
        Me.PanelLogin.Controls.Add(Me.lnklblSignUp)
        Me.PanelLogin.Controls.Add(Me.lnklblForgotPwd)
        Me.PanelLogin.Controls.Add(Me.txtEmail)
        Me.PanelLogin.Location = New System.Drawing.Point(326, 89)
        Me.PanelLogin.Name = "PanelLogin"
        Me.PanelLogin.Size = New System.Drawing.Size(306, 372)
        Me.PanelLogin.TabIndex = 30
        '
        'Label10
        '
        Me.Label10.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label10.Location = New System.Drawing.Point(10, 302)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(163, 18)
        Me.Label10.TabIndex = 48
        Me.Label10.Text = "Don't have an account?"
        '
        'Label9
        '
        Me.Label9.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.Color.Transparent
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.Green
        Me.Label9.Location = New System.Drawing.Point(67, 11)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(77, 25)
        Me.Label9.TabIndex = 47
        Me.Label9.Text = "Log In"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPwdFormat
        '
        Me.lblPwdFormat.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblPwdFormat.BackColor = System.Drawing.Color.Transparent
        Me.lblPwdFormat.ForeColor = System.Drawing.Color.Red
        Me.lblPwdFormat.Location = New System.Drawing.Point(70, 128)
        Me.lblPwdFormat.Name = "lblPwdFormat"
        Me.lblPwdFormat.Size = New System.Drawing.Size(225, 13)
        Me.lblPwdFormat.TabIndex = 26
        Me.lblPwdFormat.Text = "Must Be 7 to 16 Characters"
        Me.lblPwdFormat.Visible = False
        '
        'lblEmailFormatted
        '
        Me.lblEmailFormatted.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblEmailFormatted.BackColor = System.Drawing.Color.Transparent
        Me.lblEmailFormatted.ForeColor = System.Drawing.Color.Red
        Me.lblEmailFormatted.Location = New System.Drawing.Point(69, 68)
        Me.lblEmailFormatted.Name = "lblEmailFormatted"
        Me.lblEmailFormatted.Size = New System.Drawing.Size(210, 13)
        Me.lblEmailFormatted.TabIndex = 25
        Me.lblEmailFormatted.Text = "Email is Not Formatted Correctly"
        Me.lblEmailFormatted.Visible = False
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(32, 91)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(35, 13)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = "Email:"
        '
        'lblEmail
        '
        Me.lblEmail.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblEmail.BackColor = System.Drawing.Color.Transparent
        Me.lblEmail.ForeColor = System.Drawing.Color.Red
        Me.lblEmail.Location = New System.Drawing.Point(69, 68)
        Me.lblEmail.Name = "lblEmail"
        Me.lblEmail.Size = New System.Drawing.Size(210, 13)
        Me.lblEmail.TabIndex = 20
        Me.lblEmail.Text = "Email is Required"
        Me.lblEmail.Visible = False
        '
        'txtPwd
        '
        Me.txtPwd.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtPwd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPwd.Location = New System.Drawing.Point(72, 144)
        Me.txtPwd.MaxLength = 16
        Me.txtPwd.Name = "txtPwd"
        Me.txtPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPwd.Size = New System.Drawing.Size(208, 22)
        Me.txtPwd.TabIndex = 1
        Me.txtPwd.UseSystemPasswordChar = True
        '
        'btnLogin
        '
        Me.btnLogin.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btnLogin.AutoSize = True
        Me.btnLogin.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnLogin.BackColor = System.Drawing.Color.Transparent
        Me.btnLogin.FlatAppearance.BorderSize = 0
        Me.btnLogin.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnLogin.ForeColor = System.Drawing.Color.Transparent
        Me.btnLogin.Image = CType(resources.GetObject("btnLogin.Image"), System.Drawing.Image)
        Me.btnLogin.Location = New System.Drawing.Point(193, 229)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(85, 36)
        Me.btnLogin.TabIndex = 3
        Me.btnLogin.UseVisualStyleBackColor = False
        '
        'lblPwd
        '
        Me.lblPwd.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblPwd.BackColor = System.Drawing.Color.Transparent
        Me.lblPwd.ForeColor = System.Drawing.Color.Red
        Me.lblPwd.Location = New System.Drawing.Point(70, 128)
        Me.lblPwd.Name = "lblPwd"
        Me.lblPwd.Size = New System.Drawing.Size(210, 13)
        Me.lblPwd.TabIndex = 21
        Me.lblPwd.Text = "Password is Required"
        Me.lblPwd.Visible = False
        '
        'lblInvalid
        '
        Me.lblInvalid.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblInvalid.BackColor = System.Drawing.Color.Transparent
        Me.lblInvalid.ForeColor = System.Drawing.Color.Red
        Me.lblInvalid.Location = New System.Drawing.Point(70, 48)
        Me.lblInvalid.Name = "lblInvalid"
        Me.lblInvalid.Size = New System.Drawing.Size(210, 13)
        Me.lblInvalid.TabIndex = 22
        Me.lblInvalid.Text = "Invalid Email or Password"
        Me.lblInvalid.Visible = False
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(11, 149)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Password:"
        '
        'lnklblSignUp
        '
        Me.lnklblSignUp.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lnklblSignUp.AutoSize = True
        Me.lnklblSignUp.BackColor = System.Drawing.Color.Transparent
        Me.lnklblSignUp.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnklblSignUp.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lnklblSignUp.Location = New System.Drawing.Point(173, 301)
        Me.lnklblSignUp.Name = "lnklblSignUp"
        Me.lnklblSignUp.Size = New System.Drawing.Size(121, 18)
        Me.lnklblSignUp.TabIndex = 4
        Me.lnklblSignUp.TabStop = True
        Me.lnklblSignUp.Text = "Sign Up For Free"
        '
        'lnklblForgotPwd
        '
        Me.lnklblForgotPwd.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lnklblForgotPwd.AutoSize = True
        Me.lnklblForgotPwd.BackColor = System.Drawing.Color.Transparent
        Me.lnklblForgotPwd.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnklblForgotPwd.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lnklblForgotPwd.Location = New System.Drawing.Point(194, 180)
        Me.lnklblForgotPwd.Name = "lnklblForgotPwd"
        Me.lnklblForgotPwd.Size = New System.Drawing.Size(92, 13)
        Me.lnklblForgotPwd.TabIndex = 2
        Me.lnklblForgotPwd.TabStop = True
        Me.lnklblForgotPwd.Text = "Forgot Password?"
        '
        'txtEmail
        '
        Me.txtEmail.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtEmail.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEmail.Location = New System.Drawing.Point(72, 86)
        Me.txtEmail.MaxLength = 60
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(208, 22)
        Me.txtEmail.TabIndex = 0
        '
        'PanelSignup
        '
        Me.PanelSignup.BackColor = System.Drawing.Color.Transparent
        Me.PanelSignup.Controls.Add(Me.Label11)
        Me.PanelSignup.Controls.Add(Me.Label8)
        Me.PanelSignup.Controls.Add(Me.lblPwdFormat2)
        Me.PanelSignup.Controls.Add(Me.lblEmailFormatted2)
        Me.PanelSignup.Controls.Add(Me.lblCloud)
        Me.PanelSignup.Controls.Add(Me.lblPwd2)
        Me.PanelSignup.Controls.Add(Me.lblEmail2)
        Me.PanelSignup.Controls.Add(Me.lblLast)
        Me.PanelSignup.Controls.Add(Me.lblFirst)
        Me.PanelSignup.Controls.Add(Me.lblAccountExists)
        Me.PanelSignup.Controls.Add(Me.LinkLabel1)
        Me.PanelSignup.Controls.Add(Me.cmbCloud)
        Me.PanelSignup.Controls.Add(Me.btnSignup)
        Me.PanelSignup.Controls.Add(Me.Label7)
        Me.PanelSignup.Controls.Add(Me.Label6)
        Me.PanelSignup.Controls.Add(Me.txtPwd2)
        Me.PanelSignup.Controls.Add(Me.Label5)
        Me.PanelSignup.Controls.Add(Me.txtFirst)
        Me.PanelSignup.Controls.Add(Me.Label4)
        Me.PanelSignup.Controls.Add(Me.txtLast)
        Me.PanelSignup.Controls.Add(Me.Label3)
        Me.PanelSignup.Controls.Add(Me.TxtEmail2)
        Me.PanelSignup.Location = New System.Drawing.Point(0, 89)
        Me.PanelSignup.Name = "PanelSignup"
        Me.PanelSignup.Size = New System.Drawing.Size(313, 382)
        Me.PanelSignup.TabIndex = 31
        '
        'Label11
        '
        Me.Label11.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label11.Location = New System.Drawing.Point(70, 346)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(176, 18)
        Me.Label11.TabIndex = 49
        Me.Label11.Text = "Already have an account?"
        '
        'Label8
        '
        Me.Label8.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label8.AutoSize = True
        Me.Label8.BackColor = System.Drawing.Color.Transparent
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Green
        Me.Label8.Location = New System.Drawing.Point(81, 11)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(192, 25)
        Me.Label8.TabIndex = 46
        Me.Label8.Text = "Sign Up For Free"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPwdFormat2
        '
        Me.lblPwdFormat2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblPwdFormat2.BackColor = System.Drawing.Color.Transparent
        Me.lblPwdFormat2.ForeColor = System.Drawing.Color.Red
        Me.lblPwdFormat2.Location = New System.Drawing.Point(83, 201)
        Me.lblPwdFormat2.Name = "lblPwdFormat2"
        Me.lblPwdFormat2.Size = New System.Drawing.Size(225, 13)
        Me.lblPwdFormat2.TabIndex = 45
        Me.lblPwdFormat2.Text = "Must Be 7 to 16 Characters "
        Me.lblPwdFormat2.Visible = False
        '
        'lblEmailFormatted2
        '
        Me.lblEmailFormatted2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblEmailFormatted2.BackColor = System.Drawing.Color.Transparent
        Me.lblEmailFormatted2.ForeColor = System.Drawing.Color.Red
        Me.lblEmailFormatted2.Location = New System.Drawing.Point(83, 159)
        Me.lblEmailFormatted2.Name = "lblEmailFormatted2"
        Me.lblEmailFormatted2.Size = New System.Drawing.Size(210, 13)
        Me.lblEmailFormatted2.TabIndex = 44
        Me.lblEmailFormatted2.Text = "Email is Not Formatted Correctly"
        Me.lblEmailFormatted2.Visible = False
        '
        'lblCloud
        '
        Me.lblCloud.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblCloud.BackColor = System.Drawing.Color.Transparent
        Me.lblCloud.ForeColor = System.Drawing.Color.Red
        Me.lblCloud.Location = New System.Drawing.Point(85, 248)
        Me.lblCloud.Name = "lblCloud"
        Me.lblCloud.Size = New System.Drawing.Size(210, 13)
        Me.lblCloud.TabIndex = 43
        Me.lblCloud.Text = "Cloud Storage Provider Required"
        Me.lblCloud.Visible = False
        '
        'lblPwd2
        '
        Me.lblPwd2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblPwd2.BackColor = System.Drawing.Color.Transparent
        Me.lblPwd2.ForeColor = System.Drawing.Color.Red
        Me.lblPwd2.Location = New System.Drawing.Point(83, 202)
        Me.lblPwd2.Name = "lblPwd2"
        Me.lblPwd2.Size = New System.Drawing.Size(210, 13)
        Me.lblPwd2.TabIndex = 42
        Me.lblPwd2.Text = "Password is Required"
        Me.lblPwd2.Visible = False
        '
        'lblEmail2
        '
        Me.lblEmail2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblEmail2.BackColor = System.Drawing.Color.Transparent
        Me.lblEmail2.ForeColor = System.Drawing.Color.Red
        Me.lblEmail2.Location = New System.Drawing.Point(83, 158)
        Me.lblEmail2.Name = "lblEmail2"
        Me.lblEmail2.Size = New System.Drawing.Size(210, 13)
        Me.lblEmail2.TabIndex = 41
        Me.lblEmail2.Text = "Email is Required"
        Me.lblEmail2.Visible = False
        '
        'lblLast
        '
        Me.lblLast.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblLast.BackColor = System.Drawing.Color.Transparent
        Me.lblLast.ForeColor = System.Drawing.Color.Red
        Me.lblLast.Location = New System.Drawing.Point(85, 115)
        Me.lblLast.Name = "lblLast"
        Me.lblLast.Size = New System.Drawing.Size(210, 13)
        Me.lblLast.TabIndex = 40
        Me.lblLast.Text = "Last Name is Required"
        Me.lblLast.Visible = False
        '
        'lblFirst
        '
        Me.lblFirst.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblFirst.BackColor = System.Drawing.Color.Transparent
        Me.lblFirst.ForeColor = System.Drawing.Color.Red
        Me.lblFirst.Location = New System.Drawing.Point(83, 68)
        Me.lblFirst.Name = "lblFirst"
        Me.lblFirst.Size = New System.Drawing.Size(210, 13)
        Me.lblFirst.TabIndex = 39
        Me.lblFirst.Text = "First Name is Required"
        Me.lblFirst.Visible = False
        '
        'lblAccountExists
        '
        Me.lblAccountExists.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblAccountExists.BackColor = System.Drawing.Color.Transparent
        Me.lblAccountExists.ForeColor = System.Drawing.Color.Red
        Me.lblAccountExists.Location = New System.Drawing.Point(84, 48)
        Me.lblAccountExists.Name = "lblAccountExists"
        Me.lblAccountExists.Size = New System.Drawing.Size(210, 13)
        Me.lblAccountExists.TabIndex = 38
        Me.lblAccountExists.Text = "Account Already Exists"
        Me.lblAccountExists.Visible = False
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkLabel1.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LinkLabel1.Location = New System.Drawing.Point(247, 346)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(48, 18)
        Me.LinkLabel1.TabIndex = 11
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Log In"
        '
        'cmbCloud
        '
        Me.cmbCloud.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmbCloud.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCloud.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbCloud.FormattingEnabled = True
        Me.cmbCloud.Items.AddRange(New Object() {"----Select Your Current Cloud Provider----", "Box", "Dropbox", "Google Drive", "Onedrive"})
        Me.cmbCloud.Location = New System.Drawing.Point(86, 265)
        Me.cmbCloud.Name = "cmbCloud"
        Me.cmbCloud.Size = New System.Drawing.Size(208, 21)
        Me.cmbCloud.TabIndex = 9
        '
        'btnSignup
        '
        Me.btnSignup.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btnSignup.AutoSize = True
        Me.btnSignup.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnSignup.BackColor = System.Drawing.Color.Transparent
        Me.btnSignup.FlatAppearance.BorderSize = 0
        Me.btnSignup.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSignup.ForeColor = System.Drawing.Color.Transparent
        Me.btnSignup.Image = CType(resources.GetObject("btnSignup.Image"), System.Drawing.Image)
        Me.btnSignup.Location = New System.Drawing.Point(145, 299)
        Me.btnSignup.Name = "btnSignup"
        Me.btnSignup.Size = New System.Drawing.Size(150, 36)
        Me.btnSignup.TabIndex = 10
        Me.btnSignup.UseVisualStyleBackColor = False
        '
        'Label7
        '
        Me.Label7.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Location = New System.Drawing.Point(4, 268)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(79, 13)
        Me.Label7.TabIndex = 34
        Me.Label7.Text = "Cloud Provider:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Location = New System.Drawing.Point(27, 223)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(56, 13)
        Me.Label6.TabIndex = 32
        Me.Label6.Text = "Password:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPwd2
        '
        Me.txtPwd2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtPwd2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPwd2.Location = New System.Drawing.Point(86, 218)
        Me.txtPwd2.MaxLength = 16
        Me.txtPwd2.Name = "txtPwd2"
        Me.txtPwd2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPwd2.Size = New System.Drawing.Size(208, 22)
        Me.txtPwd2.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Location = New System.Drawing.Point(23, 90)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(60, 13)
        Me.Label5.TabIndex = 30
        Me.Label5.Text = "First Name:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtFirst
        '
        Me.txtFirst.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtFirst.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFirst.Location = New System.Drawing.Point(86, 85)
        Me.txtFirst.MaxLength = 60
        Me.txtFirst.Name = "txtFirst"
        Me.txtFirst.Size = New System.Drawing.Size(208, 22)
        Me.txtFirst.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Location = New System.Drawing.Point(23, 136)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(61, 13)
        Me.Label4.TabIndex = 28
        Me.Label4.Text = "Last Name:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtLast
        '
        Me.txtLast.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtLast.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLast.Location = New System.Drawing.Point(86, 131)
        Me.txtLast.MaxLength = 60
        Me.txtLast.Name = "txtLast"
        Me.txtLast.Size = New System.Drawing.Size(208, 22)
        Me.txtLast.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(48, 180)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(35, 13)
        Me.Label3.TabIndex = 26
        Me.Label3.Text = "Email:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TxtEmail2
        '
        Me.TxtEmail2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.TxtEmail2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtEmail2.Location = New System.Drawing.Point(86, 175)
        Me.TxtEmail2.MaxLength = 60
        Me.TxtEmail2.Name = "TxtEmail2"
        Me.TxtEmail2.Size = New System.Drawing.Size(208, 22)
        Me.TxtEmail2.TabIndex = 7
        '
        'frmLogin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = My.Resources.Resources.body_pattern
        Me.ClientSize = New System.Drawing.Size(648, 468)
        Me.Controls.Add(Me.PanelSignup)
        Me.Controls.Add(Me.PanelLogin)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLogin"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Peldavan"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.PanelLogin.ResumeLayout(False)
        Me.PanelLogin.PerformLayout()
        Me.PanelSignup.ResumeLayout(False)
        Me.PanelSignup.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PanelLogin As System.Windows.Forms.Panel
    Friend WithEvents lblPwdFormat As System.Windows.Forms.Label
    Friend WithEvents lblEmailFormatted As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblEmail As System.Windows.Forms.Label
    Friend WithEvents txtPwd As System.Windows.Forms.TextBox
    Friend WithEvents btnLogin As System.Windows.Forms.Button
    Friend WithEvents lblPwd As System.Windows.Forms.Label
    Friend WithEvents lblInvalid As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lnklblSignUp As System.Windows.Forms.LinkLabel
    Friend WithEvents lnklblForgotPwd As System.Windows.Forms.LinkLabel
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents PanelSignup As System.Windows.Forms.Panel
    Friend WithEvents lblPwdFormat2 As System.Windows.Forms.Label
    Friend WithEvents lblEmailFormatted2 As System.Windows.Forms.Label
    Friend WithEvents lblCloud As System.Windows.Forms.Label
    Friend WithEvents lblPwd2 As System.Windows.Forms.Label
    Friend WithEvents lblEmail2 As System.Windows.Forms.Label
    Friend WithEvents lblLast As System.Windows.Forms.Label
    Friend WithEvents lblFirst As System.Windows.Forms.Label
    Friend WithEvents lblAccountExists As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents cmbCloud As System.Windows.Forms.ComboBox
    Friend WithEvents btnSignup As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtPwd2 As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtFirst As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtLast As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TxtEmail2 As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label

End Class
