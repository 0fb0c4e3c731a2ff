' Stand-in for Managed DirectX (Microsoft's Windows renderer and sound library), which no registry
' serves and Mono cannot load. It holds only the types that HaloMapStruct.TagInfoStruct declares
' fields of; nothing calls a member of them, so they are empty.
Namespace Microsoft.DirectX.Direct3D
    Public Class Texture
    End Class
    Public Class Mesh
    End Class
End Namespace

Namespace Microsoft.DirectX.DirectSound
    Public Class Buffer
    End Class
End Namespace
