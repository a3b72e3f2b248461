' Stand-in for Microsoft.Vsa's IVsaSite, which no registry serves: the site the macros IDE hands to
' _Startup.SetSite, with only the two members _Startup calls.
Namespace Microsoft.Vsa
    Public Interface IVsaSite
        Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object
        Function GetGlobalInstance(ByVal name As String) As Object
    End Interface
End Namespace
