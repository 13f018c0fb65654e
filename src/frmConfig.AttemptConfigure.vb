' Shows the configuration form modally and returns its result, releasing m_Device and udp when the
' form closes.
Imports UCClient
Imports vb = Microsoft.VisualBasic
Imports System.Web.HttpUtility

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    Public Overloads Function AttemptConfigure(ByVal sCaption As String, ByVal xConfig As dbPacket) As dbResult
        On Error GoTo ErrorHandler

        m_Config = xConfig
        m_Caption = sCaption
        m_DevType = GetBrandingText("Device", "devUC")
        ' A case-insensitive "-Demo1" anywhere on the command line overrides the branded device
        ' type.
        If InStr(Command, "-Demo1", CompareMethod.Text) > 0 Then m_DevType = "devEquipment"

        ' Blocks until the form closes, so m_Result is read only afterwards.
        ShowDialog()

Cleanup:

        Return m_Result

ErrorHandler:

        DealError(Err.Description & "  @  frmConfig.AttemptConfigure")
        ' Resume Next continues past the failing line, so Return is still reached.
        Resume Next

    End Function

    Private Sub frmConfig_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        On Error GoTo ErrorHandler

Cleanup:

        m_Device = Nothing
        If udp IsNot Nothing Then udp.Close()
        GC.Collect()

        Exit Sub

ErrorHandler:
        DealError(Err.Description & "  @  frmConfig.frmConfig_FormClosed")
        Resume Next

    End Sub

End Class
