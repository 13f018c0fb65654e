<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRecDetect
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRecDetect))
        Me.pnlInit = New System.Windows.Forms.Panel()
        Me.iniRadio4 = New System.Windows.Forms.RadioButton()
        Me.iniRadio3 = New System.Windows.Forms.RadioButton()
        Me.iniRadio2 = New System.Windows.Forms.RadioButton()
        Me.iniRadio1 = New System.Windows.Forms.RadioButton()
        Me.iniLabel = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblHead = New System.Windows.Forms.Label()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.btnBack = New System.Windows.Forms.Button()
        Me.pnlDetect2 = New System.Windows.Forms.Panel()
        Me.resStatus = New System.Windows.Forms.Label()
        Me.txtDomain = New System.Windows.Forms.TextBox()
        Me.resApp = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.resTitle = New System.Windows.Forms.Label()
        Me.txtPage = New System.Windows.Forms.TextBox()
        Me.resForm = New System.Windows.Forms.Label()
        Me.resLabel = New System.Windows.Forms.Label()
        Me.pnlDetect3 = New System.Windows.Forms.Panel()
        Me.txtApp = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtCaption = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtForm = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.detDrag = New System.Windows.Forms.Label()
        Me.setRecAppDrag = New System.Windows.Forms.PictureBox()
        Me.Label56 = New System.Windows.Forms.Label()
        Me.detLabel2 = New System.Windows.Forms.Label()
        Me.pnlDetect = New System.Windows.Forms.Panel()
        Me.detLabel = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.infLabel = New System.Windows.Forms.Label()
        Me.infRadio1 = New System.Windows.Forms.RadioButton()
        Me.infRadio2 = New System.Windows.Forms.RadioButton()
        Me.pnlInfo = New System.Windows.Forms.Panel()
        Me.pnlDetect1 = New System.Windows.Forms.Panel()
        Me.List = New System.Windows.Forms.ListBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.pnlInit.SuspendLayout()
        Me.pnlDetect2.SuspendLayout()
        Me.pnlDetect3.SuspendLayout()
        CType(Me.setRecAppDrag, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlDetect.SuspendLayout()
        Me.pnlInfo.SuspendLayout()
        Me.pnlDetect1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlInit
        '
        Me.pnlInit.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlInit.Controls.Add(Me.iniRadio4)
        Me.pnlInit.Controls.Add(Me.iniRadio3)
        Me.pnlInit.Controls.Add(Me.iniRadio2)
        Me.pnlInit.Controls.Add(Me.iniRadio1)
        Me.pnlInit.Controls.Add(Me.iniLabel)
        Me.pnlInit.Location = New System.Drawing.Point(0, 36)
        Me.pnlInit.Name = "pnlInit"
        Me.pnlInit.Size = New System.Drawing.Size(430, 241)
        Me.pnlInit.TabIndex = 48
        '
        'iniRadio4
        '
        Me.iniRadio4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.iniRadio4.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.iniRadio4.Location = New System.Drawing.Point(54, 152)
        Me.iniRadio4.Name = "iniRadio4"
        Me.iniRadio4.Size = New System.Drawing.Size(350, 34)
        Me.iniRadio4.TabIndex = 58
        Me.iniRadio4.TabStop = True
        Me.iniRadio4.UseVisualStyleBackColor = True
        '
        'iniRadio3
        '
        Me.iniRadio3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.iniRadio3.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.iniRadio3.Location = New System.Drawing.Point(54, 118)
        Me.iniRadio3.Name = "iniRadio3"
        Me.iniRadio3.Size = New System.Drawing.Size(350, 34)
        Me.iniRadio3.TabIndex = 57
        Me.iniRadio3.TabStop = True
        Me.iniRadio3.UseVisualStyleBackColor = True
        '
        'iniRadio2
        '
        Me.iniRadio2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.iniRadio2.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.iniRadio2.Location = New System.Drawing.Point(54, 84)
        Me.iniRadio2.Name = "iniRadio2"
        Me.iniRadio2.Size = New System.Drawing.Size(350, 34)
        Me.iniRadio2.TabIndex = 56
        Me.iniRadio2.TabStop = True
        Me.iniRadio2.UseVisualStyleBackColor = True
        '
        'iniRadio1
        '
        Me.iniRadio1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.iniRadio1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.iniRadio1.Location = New System.Drawing.Point(54, 50)
        Me.iniRadio1.Name = "iniRadio1"
        Me.iniRadio1.Size = New System.Drawing.Size(350, 34)
        Me.iniRadio1.TabIndex = 55
        Me.iniRadio1.TabStop = True
        Me.iniRadio1.UseVisualStyleBackColor = True
        '
        'iniLabel
        '
        Me.iniLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.iniLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.iniLabel.Location = New System.Drawing.Point(17, 18)
        Me.iniLabel.Name = "iniLabel"
        Me.iniLabel.Size = New System.Drawing.Size(390, 35)
        Me.iniLabel.TabIndex = 53
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Image = Global.FenviLor.My.Resources.Resources.creditcards
        Me.Label3.Location = New System.Drawing.Point(382, 2)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(46, 35)
        Me.Label3.TabIndex = 61
        '
        'lblHead
        '
        Me.lblHead.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHead.Location = New System.Drawing.Point(17, 9)
        Me.lblHead.Name = "lblHead"
        Me.lblHead.Size = New System.Drawing.Size(375, 23)
        Me.lblHead.TabIndex = 60
        Me.lblHead.Text = "Set up recording integration"
        '
        'btnNext
        '
        Me.btnNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNext.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnNext.Location = New System.Drawing.Point(340, 287)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(72, 24)
        Me.btnNext.TabIndex = 54
        Me.btnNext.Text = "&Next"
        Me.btnNext.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'btnBack
        '
        Me.btnBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBack.Enabled = False
        Me.btnBack.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnBack.Location = New System.Drawing.Point(262, 287)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(72, 24)
        Me.btnBack.TabIndex = 62
        Me.btnBack.Text = "&Back"
        Me.btnBack.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'pnlDetect2
        '
        Me.pnlDetect2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlDetect2.Controls.Add(Me.resStatus)
        Me.pnlDetect2.Controls.Add(Me.txtDomain)
        Me.pnlDetect2.Controls.Add(Me.resApp)
        Me.pnlDetect2.Controls.Add(Me.Label6)
        Me.pnlDetect2.Controls.Add(Me.txtTitle)
        Me.pnlDetect2.Controls.Add(Me.resTitle)
        Me.pnlDetect2.Controls.Add(Me.txtPage)
        Me.pnlDetect2.Controls.Add(Me.resForm)
        Me.pnlDetect2.Controls.Add(Me.resLabel)
        Me.pnlDetect2.Location = New System.Drawing.Point(0, 36)
        Me.pnlDetect2.Name = "pnlDetect2"
        Me.pnlDetect2.Size = New System.Drawing.Size(430, 238)
        Me.pnlDetect2.TabIndex = 64
        '
        'resStatus
        '
        Me.resStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.resStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.resStatus.Location = New System.Drawing.Point(17, 67)
        Me.resStatus.Name = "resStatus"
        Me.resStatus.Size = New System.Drawing.Size(395, 48)
        Me.resStatus.TabIndex = 61
        '
        'txtDomain
        '
        Me.txtDomain.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtDomain.Location = New System.Drawing.Point(107, 145)
        Me.txtDomain.Name = "txtDomain"
        Me.txtDomain.Size = New System.Drawing.Size(305, 23)
        Me.txtDomain.TabIndex = 55
        '
        'resApp
        '
        Me.resApp.AutoSize = True
        Me.resApp.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.resApp.Location = New System.Drawing.Point(17, 149)
        Me.resApp.Name = "resApp"
        Me.resApp.Size = New System.Drawing.Size(52, 15)
        Me.resApp.TabIndex = 54
        Me.resApp.Text = "&Domain:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label6.Location = New System.Drawing.Point(17, 122)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(39, 15)
        Me.Label6.TabIndex = 60
        Me.Label6.Text = "Result"
        '
        'txtTitle
        '
        Me.txtTitle.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtTitle.Location = New System.Drawing.Point(107, 197)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(305, 23)
        Me.txtTitle.TabIndex = 59
        '
        'resTitle
        '
        Me.resTitle.AutoSize = True
        Me.resTitle.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.resTitle.Location = New System.Drawing.Point(17, 201)
        Me.resTitle.Name = "resTitle"
        Me.resTitle.Size = New System.Drawing.Size(33, 15)
        Me.resTitle.TabIndex = 58
        Me.resTitle.Text = "&Title:"
        '
        'txtPage
        '
        Me.txtPage.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtPage.Location = New System.Drawing.Point(107, 171)
        Me.txtPage.Name = "txtPage"
        Me.txtPage.Size = New System.Drawing.Size(305, 23)
        Me.txtPage.TabIndex = 57
        '
        'resForm
        '
        Me.resForm.AutoSize = True
        Me.resForm.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.resForm.Location = New System.Drawing.Point(17, 174)
        Me.resForm.Name = "resForm"
        Me.resForm.Size = New System.Drawing.Size(36, 15)
        Me.resForm.TabIndex = 56
        Me.resForm.Text = "&Page:"
        '
        'resLabel
        '
        Me.resLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.resLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.resLabel.Location = New System.Drawing.Point(17, 11)
        Me.resLabel.Name = "resLabel"
        Me.resLabel.Size = New System.Drawing.Size(390, 58)
        Me.resLabel.TabIndex = 53
        '
        'pnlDetect3
        '
        Me.pnlDetect3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlDetect3.Controls.Add(Me.txtApp)
        Me.pnlDetect3.Controls.Add(Me.Label4)
        Me.pnlDetect3.Controls.Add(Me.txtCaption)
        Me.pnlDetect3.Controls.Add(Me.Label5)
        Me.pnlDetect3.Controls.Add(Me.txtForm)
        Me.pnlDetect3.Controls.Add(Me.Label7)
        Me.pnlDetect3.Controls.Add(Me.detDrag)
        Me.pnlDetect3.Controls.Add(Me.setRecAppDrag)
        Me.pnlDetect3.Controls.Add(Me.Label56)
        Me.pnlDetect3.Controls.Add(Me.detLabel2)
        Me.pnlDetect3.Controls.Add(Me.pnlDetect)
        Me.pnlDetect3.Location = New System.Drawing.Point(0, 36)
        Me.pnlDetect3.Name = "pnlDetect3"
        Me.pnlDetect3.Size = New System.Drawing.Size(430, 241)
        Me.pnlDetect3.TabIndex = 65
        '
        'txtApp
        '
        Me.txtApp.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtApp.Location = New System.Drawing.Point(107, 156)
        Me.txtApp.Name = "txtApp"
        Me.txtApp.Size = New System.Drawing.Size(305, 23)
        Me.txtApp.TabIndex = 61
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label4.Location = New System.Drawing.Point(17, 160)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(71, 15)
        Me.Label4.TabIndex = 60
        Me.Label4.Text = "&Application:"
        '
        'txtCaption
        '
        Me.txtCaption.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtCaption.Location = New System.Drawing.Point(107, 208)
        Me.txtCaption.Name = "txtCaption"
        Me.txtCaption.Size = New System.Drawing.Size(305, 23)
        Me.txtCaption.TabIndex = 65
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label5.Location = New System.Drawing.Point(17, 212)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(33, 15)
        Me.Label5.TabIndex = 64
        Me.Label5.Text = "&Title:"
        '
        'txtForm
        '
        Me.txtForm.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtForm.Location = New System.Drawing.Point(107, 182)
        Me.txtForm.Name = "txtForm"
        Me.txtForm.Size = New System.Drawing.Size(305, 23)
        Me.txtForm.TabIndex = 63
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label7.Location = New System.Drawing.Point(17, 185)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(38, 15)
        Me.Label7.TabIndex = 62
        Me.Label7.Text = "&Form:"
        '
        'detDrag
        '
        Me.detDrag.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.detDrag.Location = New System.Drawing.Point(143, 113)
        Me.detDrag.Name = "detDrag"
        Me.detDrag.Size = New System.Drawing.Size(228, 35)
        Me.detDrag.TabIndex = 58
        Me.detDrag.Text = "(Drag the target icon to the window to detect)"
        Me.detDrag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'setRecAppDrag
        '
        Me.setRecAppDrag.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.setRecAppDrag.Image = Global.FenviLor.My.Resources.Resources.Target16
        Me.setRecAppDrag.Location = New System.Drawing.Point(107, 122)
        Me.setRecAppDrag.Name = "setDialAppDrag"
        Me.setRecAppDrag.Size = New System.Drawing.Size(16, 16)
        Me.setRecAppDrag.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.setRecAppDrag.TabIndex = 57
        Me.setRecAppDrag.TabStop = False
        '
        'Label56
        '
        Me.Label56.AutoSize = True
        Me.Label56.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label56.Location = New System.Drawing.Point(17, 122)
        Me.Label56.Name = "Label56"
        Me.Label56.Size = New System.Drawing.Size(44, 15)
        Me.Label56.TabIndex = 56
        Me.Label56.Text = "&Detect:"
        '
        'detLabel2
        '
        Me.detLabel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.detLabel2.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.detLabel2.Location = New System.Drawing.Point(17, 11)
        Me.detLabel2.Name = "detLabel2"
        Me.detLabel2.Size = New System.Drawing.Size(390, 102)
        Me.detLabel2.TabIndex = 53
        '
        'pnlDetect
        '
        Me.pnlDetect.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlDetect.Controls.Add(Me.detLabel)
        Me.pnlDetect.Location = New System.Drawing.Point(0, 0)
        Me.pnlDetect.Name = "pnlDetect"
        Me.pnlDetect.Size = New System.Drawing.Size(430, 235)
        Me.pnlDetect.TabIndex = 63
        '
        'detLabel
        '
        Me.detLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.detLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.detLabel.Location = New System.Drawing.Point(16, 6)
        Me.detLabel.Name = "detLabel"
        Me.detLabel.Size = New System.Drawing.Size(390, 133)
        Me.detLabel.TabIndex = 53
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnCancel.Location = New System.Drawing.Point(340, 356)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 24)
        Me.btnCancel.TabIndex = 66
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'infLabel
        '
        Me.infLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.infLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.infLabel.Location = New System.Drawing.Point(17, 11)
        Me.infLabel.Name = "infLabel"
        Me.infLabel.Size = New System.Drawing.Size(390, 217)
        Me.infLabel.TabIndex = 53
        '
        'infRadio1
        '
        Me.infRadio1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.infRadio1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.infRadio1.Location = New System.Drawing.Point(53, 126)
        Me.infRadio1.Name = "infRadio1"
        Me.infRadio1.Size = New System.Drawing.Size(353, 36)
        Me.infRadio1.TabIndex = 58
        Me.infRadio1.TabStop = True
        Me.infRadio1.UseVisualStyleBackColor = True
        '
        'infRadio2
        '
        Me.infRadio2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.infRadio2.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.infRadio2.Location = New System.Drawing.Point(53, 169)
        Me.infRadio2.Name = "infRadio2"
        Me.infRadio2.Size = New System.Drawing.Size(353, 36)
        Me.infRadio2.TabIndex = 59
        Me.infRadio2.TabStop = True
        Me.infRadio2.UseVisualStyleBackColor = True
        '
        'pnlInfo
        '
        Me.pnlInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlInfo.Controls.Add(Me.infRadio2)
        Me.pnlInfo.Controls.Add(Me.infRadio1)
        Me.pnlInfo.Controls.Add(Me.infLabel)
        Me.pnlInfo.Location = New System.Drawing.Point(0, 38)
        Me.pnlInfo.Name = "pnlInfo"
        Me.pnlInfo.Size = New System.Drawing.Size(430, 241)
        Me.pnlInfo.TabIndex = 62
        '
        'pnlDetect1
        '
        Me.pnlDetect1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlDetect1.Controls.Add(Me.List)
        Me.pnlDetect1.Controls.Add(Me.Label11)
        Me.pnlDetect1.Location = New System.Drawing.Point(0, 36)
        Me.pnlDetect1.Name = "pnlDetect1"
        Me.pnlDetect1.Size = New System.Drawing.Size(430, 238)
        Me.pnlDetect1.TabIndex = 67
        '
        'List
        '
        Me.List.FormattingEnabled = True
        Me.List.Location = New System.Drawing.Point(11, 99)
        Me.List.Name = "List"
        Me.List.Size = New System.Drawing.Size(401, 121)
        Me.List.TabIndex = 54
        '
        'Label11
        '
        Me.Label11.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label11.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label11.Location = New System.Drawing.Point(17, 11)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(390, 58)
        Me.Label11.TabIndex = 53
        '
        'frmRecDetect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(430, 321)
        Me.Controls.Add(Me.pnlDetect3)
        Me.Controls.Add(Me.pnlDetect2)
        Me.Controls.Add(Me.pnlDetect1)
        Me.Controls.Add(Me.pnlInit)
        Me.Controls.Add(Me.pnlInfo)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnBack)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblHead)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRecDetect"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Recording integration wizard"
        Me.pnlInit.ResumeLayout(False)
        Me.pnlDetect2.ResumeLayout(False)
        Me.pnlDetect2.PerformLayout()
        Me.pnlDetect3.ResumeLayout(False)
        Me.pnlDetect3.PerformLayout()
        CType(Me.setRecAppDrag, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlDetect.ResumeLayout(False)
        Me.pnlInfo.ResumeLayout(False)
        Me.pnlDetect1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlInit As System.Windows.Forms.Panel
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents iniLabel As System.Windows.Forms.Label
    Friend WithEvents iniRadio1 As System.Windows.Forms.RadioButton
    Friend WithEvents iniRadio4 As System.Windows.Forms.RadioButton
    Friend WithEvents iniRadio3 As System.Windows.Forms.RadioButton
    Friend WithEvents iniRadio2 As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblHead As System.Windows.Forms.Label
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents pnlDetect2 As System.Windows.Forms.Panel
    Friend WithEvents txtDomain As System.Windows.Forms.TextBox
    Friend WithEvents resApp As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtPage As System.Windows.Forms.TextBox
    Friend WithEvents resForm As System.Windows.Forms.Label
    Friend WithEvents resLabel As System.Windows.Forms.Label
    Friend WithEvents resStatus As System.Windows.Forms.Label
    Friend WithEvents pnlDetect3 As System.Windows.Forms.Panel
    Friend WithEvents detLabel2 As System.Windows.Forms.Label
    Friend WithEvents detDrag As System.Windows.Forms.Label
    Private WithEvents setRecAppDrag As System.Windows.Forms.PictureBox
    Friend WithEvents Label56 As System.Windows.Forms.Label
    Friend WithEvents txtApp As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtForm As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtCaption As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtTitle As System.Windows.Forms.TextBox
    Friend WithEvents resTitle As System.Windows.Forms.Label
    Friend WithEvents pnlDetect As System.Windows.Forms.Panel
    Friend WithEvents detLabel As System.Windows.Forms.Label
    Friend WithEvents infLabel As System.Windows.Forms.Label
    Friend WithEvents infRadio1 As System.Windows.Forms.RadioButton
    Friend WithEvents infRadio2 As System.Windows.Forms.RadioButton
    Friend WithEvents pnlInfo As System.Windows.Forms.Panel
    Friend WithEvents pnlDetect1 As System.Windows.Forms.Panel
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents List As System.Windows.Forms.ListBox
End Class
