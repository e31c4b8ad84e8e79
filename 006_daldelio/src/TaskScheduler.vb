' Creates and configures scheduled tasks through functions of a native library, and reports their
' status as text. CreateWindowsTask prefixes the task name with "rb-" and asks TaskCreation to
' make the task. It then sets the task's program from ApplicationExe, a "run <name>" parameter,
' the schedule flags and the account, in that order. TaskCreation and getTaskStatus work together:
' when creation reports code 1, the status is read to decide whether a usable task is already
' there. ApplicationExe is read as the task's program, so it should be set before
' CreateWindowsTask runs.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Public Class TaskScheduler

    ''' <summary>
    ''' Program path handed to the native ApplicationName call for each task that CreateWindowsTask
    ''' sets up.
    ''' </summary>
    Private _applicationExe As String
    ''' <summary>
    ''' Declare marshals these ByVal strings as ANSI text by default. The code below treats 0 as
    ''' success for ApplicationName, ApplicationParameter, SetScheduleFlags and ChangeUser, while
    ''' createTask and TaskStatus return their own codes.
    ''' </summary>
    Declare Function createTask Lib "Schedule.dll" Alias "CreateTask" (ByVal TaskName As String) As Integer
    Declare Function ApplicationName Lib "Schedule.dll" (ByVal TaskName As String, ByVal Name As String) As Integer
    Declare Function ApplicationParameter Lib "Schedule.dll" (ByVal TaskName As String, ByVal Parameter As String) As Integer
    Declare Function SetScheduleFlags Lib "Schedule.dll" (ByVal TaskName As String, ByVal strFlags As String) As Integer
    Declare Function ChangeUser Lib "Schedule.dll" (ByVal TaskName As String, ByVal UserName As String, ByVal Password As String, ByVal iType As Integer) As Integer
    Declare Function TaskStatus Lib "Schedule.dll" (ByVal TaskName As String) As Integer

    Public Property ApplicationExe() As String
        Get
            Return _applicationExe
        End Get
        Set(ByVal Value As String)
            _applicationExe = Value
        End Set
    End Property

    ''' <summary>
    ''' Queries the native status of "rb-" plus strTask, returns a description and also writes the
    ''' code back through ByRef itTaskStatus. Codes 1 to 8 pass through unchanged. Any other value,
    ''' for example 0 or 9, is rewritten to 1, so callers such as TaskCreation treat it the same as
    ''' an unreadable status.
    ''' </summary>
    Public Function getTaskStatus(ByVal strTask As String, ByRef itTaskStatus As Integer) As String

        Dim TaskStatusText As String
        itTaskStatus = TaskStatus("rb-" & strTask)


        If itTaskStatus = 1 Then
            'return error reading task status
            TaskStatusText = "Error Reading Task Status"
        ElseIf itTaskStatus = 2 Then
            'task ready
            TaskStatusText = "Task Ready"
        ElseIf itTaskStatus = 3 Then
            'task running
            TaskStatusText = "Task Running"
        ElseIf itTaskStatus = 4 Then
            'task disabled
            TaskStatusText = "Task Disabled"
        ElseIf itTaskStatus = 5 Then
            'task has not run yet
            TaskStatusText = "Task has not Run"
        ElseIf itTaskStatus = 6 Then
            'task not scheduled
            TaskStatusText = "Task not Scheduled"
        ElseIf itTaskStatus = 7 Then
            'no more schedules for this task
            TaskStatusText = "No More Schedules for this Task"
        ElseIf itTaskStatus = 8 Then
            TaskStatusText = "No Valid Triggers"
        Else
            'task retruns unknown flag
            itTaskStatus = 1
            TaskStatusText = "Unknown Status Flag"
        End If
        getTaskStatus = TaskStatusText

    End Function

    ''' <summary>
    ''' Steps run in a fixed order: create the task, set its program, then its parameters, then its
    ''' schedule flags, then its user. Any runtime error jumps to ErrHandler and is raised again to
    ''' the caller.
    ''' </summary>
    Public Sub CreateWindowsTask(ByVal strTaskName As String, ByVal strUser As String, ByVal strPass As String, ByVal strFlags As String, Optional ByVal intTaskStatus As Integer = 0, Optional ByVal bSilent As Boolean = False)
        ' The Throw statements below are also caught by this handler, so they reach the caller
        ' through Err.Raise with the same number, source and description.
        On Error GoTo ErrHandler

        Dim ApplicationRetStatus, ParameterRetStatus As Integer
        Dim bResult As Boolean
        Dim strAppExe As String

        Const strMN As String = "RemoteBackup.TaskScheduler.CreateWindowsTask"


        ' The first attempt uses the caller's intTaskStatus. TaskCreation returns True without
        ' calling the library when that value is neither 0 nor 1.
        If TaskCreation("rb-" & strTaskName, intTaskStatus, bSilent) Then
            'create the application name flag
            strAppExe = ApplicationExe
            ApplicationRetStatus = ApplicationName("rb-" & strTaskName, strAppExe)
            If ApplicationRetStatus = 0 Then
                bResult = True
            Else
                ' If setting the program failed, the task is created again with status 1 and the
                ' program is set once more. A second failure leaves bResult False, so none of the
                ' later steps run.
                If TaskCreation("rb-" & strTaskName, 1, bSilent) Then
                    ApplicationRetStatus = ApplicationName("rb-" & strTaskName, strAppExe)
                    If ApplicationRetStatus = 0 Then
                        bResult = True
                    Else
                        If bSilent Then
                        Else
                        End If
                    End If
                End If
            End If
            If bResult Then
                ' The parameter is "run " followed by the unprefixed name. For example, name Daily
                ' gives task rb-Daily with parameter "run Daily".
                ParameterRetStatus = ApplicationParameter("rb-" & strTaskName, "run " & strTaskName)
                If ParameterRetStatus = 0 Then
                    'we want to say that it was unsuccessful if the parameter fails, so if it is zero success is true
                    bResult = True
                Else
                    If bSilent Then
                    Else
                    End If
                    Throw New System.InvalidOperationException("Setting the task parameters failed for rb-" & strTaskName & ".")
                End If
                If SetScheduleFlags("rb-" & strTaskName, strFlags) <> 0 Then
                    Throw New System.InvalidOperationException("Setting the schedule flags failed for rb-" & strTaskName & ".")
                End If
                ' An empty user or password switches to the fixed "P"/"P" pair with type 0;
                ' otherwise the given credentials go with type 1.
                If strUser = "" Or strPass = "" Then
                    ApplicationRetStatus = ChangeUser("rb-" & strTaskName, "P", "P", 0)
                Else
                    ApplicationRetStatus = ChangeUser("rb-" & strTaskName, strUser, strPass, 1)
                End If
                ' A nonzero ChangeUser result ends the method normally in either mode, with no
                ' error raised.
                If ApplicationRetStatus = 0 Then
                    bResult = True
                Else
                    If bSilent Then
                        Exit Sub
                    Else
                    End If
                End If
            End If
        End If
        Exit Sub
ErrHandler:
        If bSilent Then
        Else
        End If
        Err.Raise(Err.Number, Err.Source, Err.Description)

    End Sub

    ''' <summary>
    ''' Returns True when the task may be treated as present. A status of 0 or 1 calls createTask;
    ''' any other status skips creation and returns True. A createTask result other than 1 counts as
    ''' success. A result of 1 triggers a status read, and the task still counts as present unless
    ''' that read yields 1. An exception leaves the return value at its default, False.
    ''' </summary>
    Public Function TaskCreation(ByVal strTaskName As String, Optional ByVal intTaskStatus As Integer = 0, Optional ByVal bSilent As Boolean = False) As Boolean
        Dim bExist As Boolean
        Dim RetStatus As Integer
        Dim itTaskStatus As Integer

        Const strMN As String = "RemoteBackup.TaskScheduler.TaskCreation"

        Try

            bExist = False

            itTaskStatus = 1

            If intTaskStatus = 0 Or intTaskStatus = 1 Then
                RetStatus = createTask(strTaskName)
                If RetStatus = 1 Then
                    ' Mid from position 4 drops the first three characters, the "rb-" prefix,
                    ' because getTaskStatus adds it back. For example, "rb-Daily" becomes "Daily",
                    ' and the query goes to "rb-Daily" again.
                    getTaskStatus(Mid(strTaskName, 4), itTaskStatus)
                    If itTaskStatus = 1 Then
                        If bSilent Then
                        Else
                        End If
                    Else
                        bExist = True
                    End If
                Else
                    bExist = True
                End If
            Else
                'default to true on other flags for now
                bExist = True
            End If
            TaskCreation = bExist
        Catch ex As Exception
        End Try

    End Function

End Class
