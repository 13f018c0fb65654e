' Stand-in for three namespaces of the outside UCClient library that FenviLor imports but uses no
' name of (UCClient.Forms.Common, UCClientDB, UCEncodeDecode); they only have to exist.

Namespace UCClient.Forms.Common
    Friend Class NamespaceMarker
    End Class
End Namespace

Namespace UCClientDB
    Friend Class NamespaceMarker
    End Class
End Namespace

Namespace UCEncodeDecode
    Friend Class NamespaceMarker
    End Class
End Namespace
