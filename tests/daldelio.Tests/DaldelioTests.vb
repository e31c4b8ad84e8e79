Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Threading.Tasks
Imports Microsoft.Win32
Imports daldelio
Imports Xunit

Public Class DaldelioTests
    Implements IDisposable

    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "daldelio.Tests." & Process.GetCurrentProcess().Id)
    Private Const Install As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{948CE7CB-9D25-11D4-9C95-000039A6B115}"

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
    End Sub

    Private ReadOnly work As String = Path.Combine(Root, Guid.NewGuid().ToString("N"))
    Private ReadOnly appLicence As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "rbspuid.rma")

    Public Sub New()
        Directory.CreateDirectory(work)
        Environment.SetEnvironmentVariable("windir", work)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(appLicence)
        Directory.Delete(work, True)
    End Sub

    Private Shared Sub SetMachineValue(keyName As String, name As String, value As String)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(keyName)
            key.SetValue(name, value)
        End Using
    End Sub

    ' Runs the updater's start, which must end within the time given, and gives what it printed
    Private Shared Function RunUpdater(ParamArray args() As String) As String
        Dim output As New StringWriter()
        Dim console As TextWriter = System.Console.Out
        System.Console.SetOut(output)
        Try
            Assert.True(Task.Run(Sub() Startup.Main(args)).Wait(TimeSpan.FromSeconds(60)), "the licence check did not end")
        Finally
            System.Console.SetOut(console)
        End Try
        Return output.ToString().Trim()
    End Function

    <Fact>
    Public Sub WithoutAGenuineLicenceTheUpdaterSaysNotLicensedAndEnds()
        Assert.Equal("Not licensed", RunUpdater())

        ' a licence file but no product ID in the registry: the product ID search runs out and the check ends
        File.WriteAllText(appLicence, "0123456789ABCDEF")
        SetMachineValue(Install, "InstallLocation", work)
        SetMachineValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Other Product", "DisplayName", "other")
        File.WriteAllText(Path.Combine(work, "rbspuid0.rma"), "0123456789ABCDEF")
        Assert.Equal("Not licensed", RunUpdater())
        Assert.False(DecryptLCSFile())
    End Sub

    <Fact>
    Public Sub AMissingAnEmptyOrAGarbledProductLicenceIsNotLicensed()
        SetMachineValue("SOFTWARE\Microsoft\Windows\CurrentVersion\", "CommonFilesDir", work)
        File.WriteAllText(Path.Combine(work, "Empty.lcs"), "")
        File.WriteAllText(Path.Combine(work, "Garbled.lcs"), "~garbled~ licence text")

        Assert.Equal("Not licensed" & vbCrLf & "Missing: not licensed" & vbCrLf & "Empty: not licensed" & vbCrLf & "Garbled: not licensed",
                     RunUpdater("Missing", "Empty", "Garbled"))
    End Sub

    <Fact>
    Public Sub DatesFollowTheShortDateFormOfTheCulture()
        ' a culture of this machine: en_GB, made with the C library's localedef into a folder of the test's own
        Dim locales As String = Directory.CreateDirectory(Path.Combine(work, "locales")).FullName
        Dim localedef As Process = Process.Start(New ProcessStartInfo("localedef", "-i en_GB -f UTF-8 """ & Path.Combine(locales, "en_GB.UTF-8") & """") With {.UseShellExecute = False})
        localedef.WaitForExit()
        Assert.Equal(0, localedef.ExitCode)
        Dim lcAll As String = Environment.GetEnvironmentVariable("LC_ALL")
        Try
            Environment.SetEnvironmentVariable("LC_ALL", "C")
            RegionalDateString = ""
            Assert.Equal("03/04/26", FormatDateAPI(#3/4/2026#))

            Environment.SetEnvironmentVariable("LOCPATH", locales)
            Environment.SetEnvironmentVariable("LC_ALL", "en_GB.UTF-8")
            RegionalDateString = ""
            Assert.Equal("04/03/26", FormatDateAPI(#3/4/2026#))
            Assert.Equal("31/12/29", FormatRegDateAPI("12", "31", "2029"))
        Finally
            Environment.SetEnvironmentVariable("LC_ALL", lcAll)
            Environment.SetEnvironmentVariable("LOCPATH", Nothing)
            RegionalDateString = ""
        End Try
    End Sub

    <Fact>
    Public Sub ACreatedTaskReadsBackItsStatus()
        ' a windir not made yet: the scheduler's folder is there on Windows, so the stand-in makes it
        Environment.SetEnvironmentVariable("windir", Path.Combine(work, "Windows"))
        Dim scheduler As New TaskScheduler()
        scheduler.ApplicationExe = "/opt/rb/rbackup.exe"
        Dim status As Integer

        scheduler.CreateWindowsTask("daily", "", "", "DAILY 02:00")

        Assert.Equal("Task has not Run", scheduler.getTaskStatus("daily", status))
        Assert.Equal(5, status)
        Assert.Contains("Parameters=run daily", File.ReadAllText(Path.Combine(work, "Windows", "Tasks", "rb-daily.job")))

        ' the task is there already: it takes the new schedule
        scheduler.CreateWindowsTask("daily", "", "", "WEEKLY MON 03:00")
        Assert.Contains("Flags=WEEKLY MON 03:00", File.ReadAllText(Path.Combine(work, "Windows", "Tasks", "rb-daily.job")))
    End Sub

    <Fact>
    Public Sub AMissingTaskGivesTheErrorReadingStatus()
        Dim status As Integer
        Assert.Equal("Error Reading Task Status", New TaskScheduler().getTaskStatus("never-made", status))
        Assert.Equal(1, status)
    End Sub

End Class
