<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDial
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                ' Exit disposes the overlay once more after closing it, when its handle is gone.
                If IsHandleCreated Then ChangeClipboardChain(Me.Handle, mNextClipBoardViewerHWnd)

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
        Me.components = New System.ComponentModel.Container
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.btnDial = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.btnHangup = New System.Windows.Forms.Button
        Me.Timer500 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Magenta
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(1, 1)
        Me.Label1.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.Color.Magenta
        Me.Label2.Location = New System.Drawing.Point(119, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(1, 1)
        Me.Label2.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.BackColor = System.Drawing.Color.Magenta
        Me.Label3.Location = New System.Drawing.Point(19, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(1, 1)
        Me.Label3.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.BackColor = System.Drawing.Color.Magenta
        Me.Label4.Location = New System.Drawing.Point(138, 27)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(1, 1)
        Me.Label4.TabIndex = 3
        '
        'btnDial
        '
        Me.btnDial.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnDial.Image = My.Resources.Resources.MakeCall16
        Me.btnDial.Location = New System.Drawing.Point(94, 4)
        Me.btnDial.Name = "btnDial"
        Me.btnDial.Size = New System.Drawing.Size(22, 22)
        Me.btnDial.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.btnDial, "Dial")
        Me.btnDial.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label5.BackColor = System.Drawing.Color.Magenta
        Me.Label5.Location = New System.Drawing.Point(2, 2)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(91, 24)
        Me.Label5.TabIndex = 5
        '
        'btnHangup
        '
        Me.btnHangup.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnHangup.Image = My.Resources.Resources.Hangup16
        Me.btnHangup.Location = New System.Drawing.Point(116, 4)
        Me.btnHangup.Name = "btnHangup"
        Me.btnHangup.Size = New System.Drawing.Size(22, 22)
        Me.btnHangup.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.btnHangup, "Hangup")
        Me.btnHangup.UseVisualStyleBackColor = True
        '
        'Timer500
        '
        Me.Timer500.Enabled = True
        Me.Timer500.Interval = 1000
        '
        'frmDial
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(118, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(139, 28)
        Me.Controls.Add(Me.btnHangup)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnDial)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmDial"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.TransparencyKey = System.Drawing.Color.Magenta
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnDial As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnHangup As System.Windows.Forms.Button
    Friend WithEvents Timer500 As System.Windows.Forms.Timer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
