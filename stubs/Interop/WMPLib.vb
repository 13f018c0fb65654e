' Stand-in for the media player's type library interop (namespace WMPLib): the play state and the
' player's play/stop controls, as ctlCallPlayer uses them through AxWMPLib.AxWindowsMediaPlayer.

Namespace WMPLib

    Public Enum WMPPlayState
        wmppsUndefined = 0
        wmppsStopped = 1
        wmppsPlaying = 3
    End Enum

    Public Interface IWMPControls
        Sub play()
        Sub [stop]()
    End Interface

End Namespace
