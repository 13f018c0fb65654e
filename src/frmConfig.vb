' Declares the controls and working state of a Windows Forms dialog as one part of a partial class
' derived from Form. Every control is held in a Friend WithEvents field, so handler methods in the
' class can bind to it through a Handles clause, and other code in the same assembly can reach it.
' Below the controls sit private fields for device objects, dbPacket and dbResult values,
' ctlSection references, flags, strings, a dictionary of packets keyed by string and a UDP client.
' All of these start at their type defaults except the dictionary, which is created with each form
' instance.
Imports UCClient
Imports System.Web
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because the field is WithEvents, assigning a different Button to it detaches the
    ''' Handles-bound handlers from the old instance and attaches them to the new one. Setting it to
    ''' Nothing detaches them without disposing the control.
    ''' </summary>
    Friend WithEvents setAppTestSearch As System.Windows.Forms.Button
    Friend WithEvents setAppTestTel As System.Windows.Forms.TextBox
    Friend WithEvents Label112 As System.Windows.Forms.Label
    Friend WithEvents PagePanel As System.Windows.Forms.Panel
    Friend WithEvents picM As System.Windows.Forms.PictureBox
    Friend WithEvents picR As System.Windows.Forms.PictureBox
    Friend WithEvents picL As System.Windows.Forms.PictureBox
    Friend WithEvents lblPageText As System.Windows.Forms.Label
    Friend WithEvents lblPagePic As System.Windows.Forms.PictureBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents setSysStartup As System.Windows.Forms.CheckBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents grdDialing As System.Windows.Forms.DataGridView
    Friend WithEvents verGrid As System.Windows.Forms.DataGridView
    Friend WithEvents verCopy As System.Windows.Forms.Button
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents logEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents logCopy As System.Windows.Forms.Button
    Friend WithEvents logGrid As System.Windows.Forms.DataGridView
    Friend WithEvents setDeviceAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents setOutboundAction As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents setDialTapi As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents setDialValidStart As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents setDialValidMax As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents setDialValidMin As System.Windows.Forms.TextBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents pnlCRMTest As System.Windows.Forms.Panel
    Friend WithEvents pnlCRMOptions As System.Windows.Forms.Panel
    Friend WithEvents setAppName As System.Windows.Forms.TextBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents logDevices As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' Column fields refer to column objects, not positions, so moving a column to another
    ''' DisplayIndex does not change which column a field points to.
    ''' </summary>
    Friend WithEvents DataGridViewImageColumn5 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents DataGridViewTextBoxColumn12 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn11 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column11 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewImageColumn3 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents DataGridViewTextBoxColumn7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn8 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn9 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents setDialAppExport As System.Windows.Forms.Button
    ''' <summary>
    ''' ShowDialog on these dialogs returns DialogResult.OK or Cancel, and the chosen path is read
    ''' from FileName afterwards. The dialog itself neither reads nor writes the file.
    ''' </summary>
    Friend WithEvents dlgExport As System.Windows.Forms.SaveFileDialog
    Friend WithEvents dlgImport As System.Windows.Forms.OpenFileDialog
    Friend WithEvents setPreviewCall As System.Windows.Forms.CheckBox
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents btnClearHistory As System.Windows.Forms.Button
    Friend WithEvents grdEvents As System.Windows.Forms.DataGridView
    Friend WithEvents setEventImport As System.Windows.Forms.Button
    Friend WithEvents setEventEdit As System.Windows.Forms.Button
    Friend WithEvents setEventDelete As System.Windows.Forms.Button
    Friend WithEvents setEventAdd As System.Windows.Forms.Button
    Friend WithEvents DataGridViewImageColumn7 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents DataGridViewTextBoxColumn16 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn18 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn17 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column13 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewImageColumn6 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents DataGridViewTextBoxColumn13 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn14 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn15 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column14 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pnlSocial As System.Windows.Forms.Panel
    Friend WithEvents Label61 As System.Windows.Forms.Label
    Friend WithEvents grdSocial As System.Windows.Forms.DataGridView
    Friend WithEvents setSocEdit As System.Windows.Forms.Button
    Friend WithEvents setSocDelete As System.Windows.Forms.Button
    Friend WithEvents setSocAdd As System.Windows.Forms.Button
    Friend WithEvents DataGridViewImageColumn8 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents DataGridViewTextBoxColumn19 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn20 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn21 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents btnMessagePlay As System.Windows.Forms.Button
    Friend WithEvents btnMessageLoad As System.Windows.Forms.Button
    Friend WithEvents setMessageSound As System.Windows.Forms.TextBox
    Friend WithEvents Label58 As System.Windows.Forms.Label
    Friend WithEvents setPreviewMsg As System.Windows.Forms.CheckBox
    Friend WithEvents pnlNet35 As System.Windows.Forms.Panel
    Friend WithEvents Label59 As System.Windows.Forms.Label
    Friend WithEvents Label60 As System.Windows.Forms.Label
    Friend WithEvents pnlMessage1 As System.Windows.Forms.Panel
    Friend WithEvents pnlMessages1b As System.Windows.Forms.Panel

    ''' <summary>
    ''' From here on the fields hold state for the lifetime of the form instance rather than
    ''' controls.
    ''' </summary>
    Private m_Result As dbResult
    Private m_Config As dbPacket
    ''' <summary>
    ''' String fields start as Nothing, not as an empty string. String.IsNullOrEmpty treats both
    ''' alike, but calling Length or another instance member on Nothing throws
    ''' NullReferenceException.
    ''' </summary>
    Private m_DevType As String
    ''' <summary>
    ''' Declared As Object, so any kind of object can be stored here. Using it as a specific control
    ''' type requires a cast or late-bound calls, and a wrong type shows up only at run time.
    ''' </summary>
    Private m_DevControl As Object
    ''' <summary>
    ''' Any implementation of Interfaces.IDevice can be held here. Until one is assigned the field
    ''' is Nothing, so every call through it needs that assignment first.
    ''' </summary>
    Private m_Device As Interfaces.IDevice
    Private m_DevMode As String
    Private m_CurrPanel As String
    ''' <summary>
    ''' Each ctlSection field is a plain reference and is Nothing until something is assigned to it.
    ''' </summary>
    Private m_secCrm As ctlSection
    Private m_secNet As ctlSection
    ''' <summary>
    ''' Boolean fields start False when the form is constructed, so each flag reads as unset until
    ''' code sets it.
    ''' </summary>
    Private m_Translated As Boolean
    Private m_Caption As String
    Private m_CrmReady As Boolean
    Private m_CrmPendingId As String
    Private m_SocialLicense As String
    ''' <summary>
    ''' Unlike the other state fields this flag is Friend, so any code in the same assembly that
    ''' holds the form instance can read or set it directly.
    ''' </summary>
    Friend m_Apply As Boolean
    ''' <summary>
    ''' The dictionary is created with the form. Add with an
    ''' existing key throws ArgumentException, while assigning through the indexer replaces the
    ''' stored packet.
    ''' </summary>
    Private cfgCrm As New Dictionary(Of String, dbPacket)
    ''' <summary>
    ''' A UdpClient holds an operating-system socket from construction until Close or Dispose is
    ''' called. While this field is Nothing, no socket exists through it.
    ''' </summary>
    Private udp As System.Net.Sockets.UdpClient
    Private sTest As String
    ''' <summary>
    ''' Its type is Interfaces.IDeviceContacts, a different interface from the one m_Device uses, so
    ''' it can refer to an object other than the one in m_Device.
    ''' </summary>
    Private devTest As Interfaces.IDeviceContacts

End Class
