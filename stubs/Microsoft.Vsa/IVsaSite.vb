' Stand-in for the macro host's Microsoft.Vsa assembly, which no registry serves: the site through
' which a macro project's _Startup gets its event sources and global objects from the host.
Namespace Microsoft.Vsa

    Public Interface IVsaSite
        Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object
        Function GetGlobalInstance(ByVal name As String) As Object
    End Interface

End Namespace
