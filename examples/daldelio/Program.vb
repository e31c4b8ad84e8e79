' Example caller of 006 daldelio's TaskScheduler: creates the scheduled task of a backup job ("rb-<job>",
' started as "<program> run <job>") and reads its status back.
'   TaskExample <job> <program> [schedule flags]
' The task scheduler stand-in (stubs/native/Schedule) keeps the task in $windir/Tasks (/tmp/Tasks without windir).
Imports System
Imports daldelio

Module Program

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: TaskExample <job> <program> [schedule flags]")
            Return
        End If
        Dim scheduler As New TaskScheduler()
        scheduler.ApplicationExe = args(1)
        Dim status As Integer
        Console.WriteLine("before: " & scheduler.getTaskStatus(args(0), status) & " (" & status & ")")
        scheduler.CreateWindowsTask(args(0), "", "", If(args.Length > 2, args(2), ""))
        Console.WriteLine("after:  " & scheduler.getTaskStatus(args(0), status) & " (" & status & ")")
    End Sub

End Module
