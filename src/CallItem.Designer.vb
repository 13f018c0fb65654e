<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CallItem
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
    Me.components = New System.ComponentModel.Container
    Me.txtCalled = New System.Windows.Forms.Label
    Me.txtCaller = New System.Windows.Forms.Label
    Me.Picture = New System.Windows.Forms.PictureBox
    Me.txtState = New System.Windows.Forms.Label
    Me.txtDuration = New System.Windows.Forms.Label
    Me.txtExtension = New System.Windows.Forms.Label
    Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
    CType(Me.Picture, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'txtCalled
    '
    Me.txtCalled.AutoSize = True
    Me.txtCalled.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtCalled.Location = New System.Drawing.Point(25, 22)
    Me.txtCalled.Name = "txtCalled"
    Me.txtCalled.Size = New System.Drawing.Size(48, 15)
    Me.txtCalled.TabIndex = 1
    Me.txtCalled.Text = "(Called)"
    '
    'txtCaller
    '
    Me.txtCaller.AutoSize = True
    Me.txtCaller.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtCaller.Location = New System.Drawing.Point(8, 6)
    Me.txtCaller.Name = "txtCaller"
    Me.txtCaller.Size = New System.Drawing.Size(45, 15)
    Me.txtCaller.TabIndex = 2
    Me.txtCaller.Text = "(Caller)"
    '
    'Picture
    '
    Me.Picture.BackColor = System.Drawing.Color.Transparent
    Me.Picture.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
    Me.Picture.Image = My.Resources.Resources.Arrow1
    Me.Picture.Location = New System.Drawing.Point(13, 23)
    Me.Picture.Name = "Picture"
    Me.Picture.Size = New System.Drawing.Size(10, 16)
    Me.Picture.TabIndex = 3
    Me.Picture.TabStop = False
    '
    'txtState
    '
    Me.txtState.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.txtState.AutoSize = True
    Me.txtState.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtState.Location = New System.Drawing.Point(10, 53)
    Me.txtState.Name = "txtState"
    Me.txtState.Size = New System.Drawing.Size(41, 15)
    Me.txtState.TabIndex = 4
    Me.txtState.Text = "(State)"
    '
    'txtDuration
    '
    Me.txtDuration.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtDuration.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtDuration.Location = New System.Drawing.Point(114, 53)
    Me.txtDuration.Name = "txtDuration"
    Me.txtDuration.Size = New System.Drawing.Size(61, 15)
    Me.txtDuration.TabIndex = 5
    Me.txtDuration.Text = "(Duration)"
    Me.txtDuration.TextAlign = System.Drawing.ContentAlignment.TopRight
    '
    'txtExtension
    '
    Me.txtExtension.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtExtension.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtExtension.Location = New System.Drawing.Point(110, 6)
    Me.txtExtension.Name = "txtExtension"
    Me.txtExtension.Size = New System.Drawing.Size(65, 15)
    Me.txtExtension.TabIndex = 6
    Me.txtExtension.Text = "(Extension)"
    Me.txtExtension.TextAlign = System.Drawing.ContentAlignment.TopRight
    '
    'Timer1
    '
    Me.Timer1.Enabled = True
    Me.Timer1.Interval = 1000
    '
    'CallItem
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.Color.Transparent
    Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
    Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.Controls.Add(Me.txtExtension)
    Me.Controls.Add(Me.txtDuration)
    Me.Controls.Add(Me.txtState)
    Me.Controls.Add(Me.Picture)
    Me.Controls.Add(Me.txtCaller)
    Me.Controls.Add(Me.txtCalled)
    Me.DoubleBuffered = True
    Me.Name = "CallItem"
    Me.Size = New System.Drawing.Size(180, 75)
    CType(Me.Picture, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents txtCalled As System.Windows.Forms.Label
  Friend WithEvents txtCaller As System.Windows.Forms.Label
  Friend WithEvents Picture As System.Windows.Forms.PictureBox
  Friend WithEvents txtState As System.Windows.Forms.Label
  Friend WithEvents txtDuration As System.Windows.Forms.Label
  Friend WithEvents txtExtension As System.Windows.Forms.Label
  Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
