' Stand-in for the media player's ActiveX control host (AxWMPLib.AxWindowsMediaPlayer). There is
' no COM and no sound device here: the control keeps what it was told to play (URL) and the play
' state that the calls lead to. OcxState holds the state the designer loads from the .resx.
' Written from the calls in ctlCallPlayer.

Namespace AxWMPLib

    Public Class AxWindowsMediaPlayer
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        Private m_URL As String = ""
        Private m_State As WMPLib.WMPPlayState = WMPLib.WMPPlayState.wmppsUndefined
        Private m_Controls As New PlayerControls(Me)

        Public Property OcxState As System.Windows.Forms.AxHost.State

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        ' A new address is loaded, not started.
        Public Property URL As String
            Get
                Return m_URL
            End Get
            Set(ByVal value As String)
                m_URL = value
                m_State = IIf(Len(value) = 0, WMPLib.WMPPlayState.wmppsUndefined, WMPLib.WMPPlayState.wmppsStopped)
            End Set
        End Property

        Public ReadOnly Property playState As WMPLib.WMPPlayState
            Get
                Return m_State
            End Get
        End Property

        Public ReadOnly Property Ctlcontrols As WMPLib.IWMPControls
            Get
                Return m_Controls
            End Get
        End Property

        ' Closes the loaded media; the address stays as it was given.
        Public Sub close()
            m_State = WMPLib.WMPPlayState.wmppsUndefined
        End Sub

        Private Class PlayerControls
            Implements WMPLib.IWMPControls

            Private m_Player As AxWindowsMediaPlayer

            Public Sub New(ByVal oPlayer As AxWindowsMediaPlayer)
                m_Player = oPlayer
            End Sub

            Public Sub play() Implements WMPLib.IWMPControls.play
                If Len(m_Player.m_URL) > 0 Then m_Player.m_State = WMPLib.WMPPlayState.wmppsPlaying
            End Sub

            Public Sub [stop]() Implements WMPLib.IWMPControls.stop
                If m_Player.m_State = WMPLib.WMPPlayState.wmppsPlaying Then m_Player.m_State = WMPLib.WMPPlayState.wmppsStopped
            End Sub
        End Class
    End Class

End Namespace
