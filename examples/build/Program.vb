' Example of 001 build's clVersions: prints the version, the change log and the development notes.
'   BuildExample [changelog|notes]   (both when no argument is given)
Imports System
Imports build

Module Program

    Sub Main(args As String())
        Dim versions As New clVersions()
        Dim part As String = If(args.Length > 0, args(0).ToLowerInvariant(), "")
        Console.WriteLine(clVersions.strCurrentVersion & " (" & clVersions.strVerRelDate & ")")
        Console.WriteLine()
        If part <> "notes" Then Console.WriteLine(versions.GetChangeLog().ToString())
        If part <> "changelog" Then Console.WriteLine(versions.GetDevelopmentNotes().ToString())
    End Sub

End Module
