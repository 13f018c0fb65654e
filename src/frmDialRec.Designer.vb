<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDialRec
    Inherits System.Windows.Forms.Form

    Friend WithEvents optWindows As System.Windows.Forms.RadioButton
    Friend WithEvents optInternet As System.Windows.Forms.RadioButton
    Friend WithEvents picTarget As System.Windows.Forms.PictureBox
    Friend WithEvents lblTarget As System.Windows.Forms.Label
    Friend WithEvents btnDetect As System.Windows.Forms.Button
    Friend WithEvents lstPages As System.Windows.Forms.ListBox
    Friend WithEvents lblApp As System.Windows.Forms.Label
    Friend WithEvents txtApp As System.Windows.Forms.TextBox
    Friend WithEvents lblForm As System.Windows.Forms.Label
    Friend WithEvents txtForm As System.Windows.Forms.TextBox
    Friend WithEvents lblField As System.Windows.Forms.Label
    Friend WithEvents txtField As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.optWindows = New RadioButton With {.Name = "optWindows", .Text = "&Windows application", .Location = New Point(12, 10), .Size = New Size(190, 22)}
        Me.optInternet = New RadioButton With {.Name = "optInternet", .Text = "Web &page", .Location = New Point(210, 10), .Size = New Size(190, 22)}
        Me.picTarget = New PictureBox With {.Name = "picTarget", .Image = My.Resources.Target16, .SizeMode = PictureBoxSizeMode.CenterImage, .Location = New Point(12, 42), .Size = New Size(24, 24), .BorderStyle = BorderStyle.FixedSingle}
        Me.lblTarget = New Label With {.Name = "lblTarget", .Text = "(Drag the target icon to the window to detect)", .Location = New Point(44, 46), .Size = New Size(360, 20)}
        Me.btnDetect = New Button With {.Name = "btnDetect", .Text = "&Detect", .Location = New Point(12, 40), .Size = New Size(90, 26)}
        Me.lstPages = New ListBox With {.Name = "lstPages", .Location = New Point(110, 40), .Size = New Size(300, 82), .IntegralHeight = False}
        Me.lblApp = New Label With {.Name = "lblApp", .Text = "Application:", .Location = New Point(12, 135), .Size = New Size(95, 20)}
        Me.txtApp = New TextBox With {.Name = "txtApp", .Location = New Point(110, 132), .Size = New Size(300, 23)}
        Me.lblForm = New Label With {.Name = "lblForm", .Text = "Form:", .Location = New Point(12, 165), .Size = New Size(95, 20)}
        Me.txtForm = New TextBox With {.Name = "txtForm", .Location = New Point(110, 162), .Size = New Size(300, 23)}
        Me.lblField = New Label With {.Name = "lblField", .Text = "Textbox:", .Location = New Point(12, 195), .Size = New Size(95, 20)}
        Me.txtField = New TextBox With {.Name = "txtField", .Location = New Point(110, 192), .Size = New Size(300, 23)}
        Me.btnOK = New Button With {.Name = "btnOK", .Text = "OK", .Location = New Point(240, 232), .Size = New Size(80, 26)}
        Me.btnCancel = New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(330, 232), .Size = New Size(80, 26)}
        Me.Controls.AddRange(New Control() {optWindows, optInternet, picTarget, lblTarget, btnDetect, lstPages, lblApp, txtApp, lblForm, txtForm, lblField, txtField, btnOK, btnCancel})
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.ClientSize = New Size(424, 270)
        Me.Font = New Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Name = "frmDialRec"
    End Sub

End Class
