' Enums and delegates of the project that the forms and controls share.

' How a Presence tile lays out its second line (Presence.Style).
Public Enum PresenceStyles
  SingleLine
  Status
  ContactName
  Department
  SkillGroup
End Enum

' Which side a Presence tile keeps its picture on (Presence.Alignment).
Public Enum Alignments
  LeftAligned
End Enum

' The kind of sound PlaySound is asked to play.
Public Enum SoundType
  Ringing
  Message
  Waiting
End Enum

' Marshals an entity monitor's Removed event onto the UI thread.
Public Delegate Sub Delegate_Removed(ByVal sEntityId As String)

' Marshals a list monitor's Updated event onto the UI thread.
Public Delegate Sub Delegate_ListUpdated(ByVal sEntityId As String, ByVal EntityOrPeer As UCClient.dbPacket, ByVal sChanges As String)

' Marshals a single entity's Updated event onto the UI thread.
Public Delegate Sub Delegate_ItemUpdated(ByVal sEntityId As String, ByVal Packet As UCClient.dbPacket, ByVal sChanges As String)
