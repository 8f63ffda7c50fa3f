' Part of the patched xsp4 (see build-xsp4.sh): writes a copy of Debian's xsp4.exe whose references
' to the Mono.Security.Protocol.Tls types (removed in Mono 6) point at XspTlsStub.dll.
' Usage: PatchXsp4.exe <xsp4.exe> <patched xsp4.exe>
Imports Mono.Cecil

Module PatchXsp4
    Function Main(ByVal args As String()) As Integer
        Dim xsp As ModuleDefinition = ModuleDefinition.ReadModule(args(0))
        Dim stub As New AssemblyNameReference("XspTlsStub", New Version(1, 0, 0, 0))
        xsp.AssemblyReferences.Add(stub)
        Dim retargeted As Integer = 0
        For Each reference As TypeReference In xsp.GetTypeReferences()
            If reference.Namespace = "Mono.Security.Protocol.Tls" Then
                reference.Scope = stub
                retargeted += 1
            End If
        Next
        xsp.Assembly.Name.PublicKey = New Byte() {}
        xsp.Attributes = xsp.Attributes And Not ModuleAttributes.StrongNameSigned
        xsp.Write(args(1))
        Console.WriteLine("retargeted " & retargeted & " type references -> " & args(1))
        Return 0
    End Function
End Module
