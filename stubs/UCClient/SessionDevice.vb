' Stands in for the device side of the outside UCClient library's session: Session.CommonDevice,
' the peers device over all DEVICE and USER rows ("UCCLIENT.COMMONDEVICE"), and the session's
' phone switch (DeviceSwitch.vb).

Namespace UCClient

    Partial Public Class Session

        Private m_CommonDevice As Device
        Private m_Switch As DeviceSwitch
        Private ReadOnly m_DeviceLock As New Object

        Public ReadOnly Property CommonDevice As Device
            Get
                SyncLock m_DeviceLock
                    If m_CommonDevice Is Nothing Then m_CommonDevice = Device.CreateCommon(Me)
                    Return m_CommonDevice
                End SyncLock
            End Get
        End Property

        Friend ReadOnly Property Switch As DeviceSwitch
            Get
                SyncLock m_DeviceLock
                    If m_Switch Is Nothing Then m_Switch = New DeviceSwitch(Me)
                    Return m_Switch
                End SyncLock
            End Get
        End Property

    End Class

End Namespace
