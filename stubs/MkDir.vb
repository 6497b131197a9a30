' Stand-in for Microsoft.VisualBasic's MkDir off Windows: Mono's raises error 57 for a folder that
' exists, where .NET Framework's raises 75, the number DirMake lets pass.
Module FileSystemStub
    Sub MkDir(ByVal Path As String)
        If System.IO.Directory.Exists(Path) Then Err.Raise(75)
        FileSystem.MkDir(Path)
    End Sub
End Module
