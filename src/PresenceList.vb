' Declares the state of a user control that lays out presence data in grid columns, with two menu
' items and a DoAction event for listeners. Device, entity and peer sources sit beside a filter,
' an entity-type string and a cell style, and the WithEvents fields let handlers bind by Handles
' clauses.
Imports System.ComponentModel
Imports UCClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PresenceList
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Only code inside this class can raise the event, through RaiseEvent, and it uses the
    ''' DoActionEventHandler signature.
    ''' </summary>
    Public Event DoAction As DoActionEventHandler

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The grid columns are declared WithEvents so handlers can bind to them by name; two of them
    ''' (photo and picture) show images and the rest show text.
    ''' </summary>
    Friend WithEvents colGroup As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPhoto As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colPicture As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colCurrentTel As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDepartment As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDirection As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colUserState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAgentState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colMessageState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDndState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colForwardState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colContactState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colMessage As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents mnuGroupAgentState As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortAgentState As System.Windows.Forms.ToolStripMenuItem

#Region " Layout Variables "


#Region " Base Fields "

    ' Presence Data
    Private WithEvents m_Device As Interfaces.IDevicePeers
    ''' <summary>
    ''' Unlike m_Device, this field has no WithEvents, so no Handles clause can bind to its events.
    ''' </summary>
    Private m_DeviceT As Interfaces.IDeviceTelephony
    ''' <summary>
    ''' With WithEvents, assigning a new instance moves any Handles-bound handlers from the old
    ''' object to the new one.
    ''' </summary>
    Private WithEvents m_Devices As Entities
    Private WithEvents m_Peers As Peers

    Private m_EntityType As String
    Private m_Filter As dbFilter

    Private StyleGroup As DataGridViewCellStyle

#End Region

    ' Titles

#End Region

End Class
