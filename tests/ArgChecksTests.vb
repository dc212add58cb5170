Imports System.Diagnostics
Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs DLManage.exe under mono as its users do, with DIRECTORY_LDIF set to ldif (unset when Nothing),
' and reads what it prints and what it appends to DL-Log.txt beside the exe.
Public Module Program
    ''' <summary>
    ''' Four directories up from the test assembly's folder; the exe, its log and the sample
    ''' directory are all found from there.
    ''' </summary>
    Private ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Public ReadOnly ExeDir As String = Path.Combine(Root, "src", "bin", "Debug", "net48")
    Public ReadOnly Sample As String = Path.Combine(Root, "stubs", "directory.ldif")

    ' A copy of the sample directory, for one test to change.
    Public Function NewDirectory() As String
        ' GetTempFileName creates an empty file, so the copy below must be allowed to overwrite
        ' it; without True, File.Copy throws because the destination exists.
        Dim copy As String = Path.GetTempFileName()
        File.Copy(Sample, copy, True)
        Return copy
    End Function

    ''' <summary>
    ''' The log is compared, not read whole: if DL-Log.txt held 120 characters before the run and
    ''' 180 after, appendedLog is the last 60, which holds only because the log grows and tests
    ''' never run at once, as the assembly attribute ensures.
    ''' </summary>
    Public Function Run(ldif As String, ByRef appendedLog As String, ParamArray args() As String) As String
        Dim logPath As String = Path.Combine(ExeDir, "DL-Log.txt")
        Dim before As String = If(File.Exists(logPath), File.ReadAllText(logPath), String.Empty)
        Dim psi As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        ' An inherited DIRECTORY_LDIF is dropped, so Nothing really leaves it unset and the stub
        ' fails with its No directory error.
        psi.Environment.Remove("DIRECTORY_LDIF")
        If ldif IsNot Nothing Then psi.Environment("DIRECTORY_LDIF") = ldif
        ' ArgumentList passes each argument whole, so a group name with a space, such as Accounts
        ' Users, reaches the exe as one argument.
        psi.ArgumentList.Add(Path.Combine(ExeDir, "DLManage.exe"))
        For Each a As String In args
            psi.ArgumentList.Add(a)
        Next
        Using p As Process = Process.Start(psi)
            ' Standard error follows standard output rather than being interleaved, so assertions
            ' look for contained text only.
            Dim output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            appendedLog = If(File.Exists(logPath), File.ReadAllText(logPath), String.Empty).Substring(before.Length)
            Return output
        End Using
    End Function
End Module

Public Class ArgChecksTests

    <Fact>
    Public Sub NoArgumentsShowsGeneralHelpAndLogsIt()
        Dim log As String = Nothing
        Dim output As String = Run(Nothing, log)
        Assert.Contains("DLManage.exe accepts the following commands:", output)
        Assert.Contains("VIEWMEMBERS", output)
        Assert.Contains("displays the command help screen", log)
    End Sub

    <Fact>
    Public Sub EachCommandHasItsOwnHelp()
        Dim log As String = Nothing
        Assert.Contains("DLManage.exe Add [Username] [GroupName]", Run(Nothing, log, "ADD", "/?"))
        Assert.Contains("DLManage.exe Remove [Username] [GroupName]", Run(Nothing, log, "remove", "/?"))
        Assert.Contains("DLManage.exe ClearAll [GroupName]", Run(Nothing, log, "ClearAll", "/?"))
        Assert.Contains("DLManage.exe ViewMembers [GroupName]", Run(Nothing, log, "viewmembers", "/?"))
        ' log holds only what the last Run appended, so this shows that ViewMembers help adds
        ' nothing to the log.
        Assert.Equal(String.Empty, log)
    End Sub

    <Fact>
    Public Sub InvalidArgumentsAreRejectedBeforeTheDirectory()
        Dim log As String = Nothing
        ' No directory is set and the stub throws on any read, so these messages show the
        ' arguments are checked first.
        Assert.Contains("Error: Invalid parameter used for first argument.", Run(Nothing, log, "frobnicate", "x"))
        Assert.Contains("Error: Invalid parameter used for first argument.", log)

        Dim output As String = Run(Nothing, log, "add", "dsmith", "SalesReps", "extra")
        Assert.Contains("Add or Remove requires 2 arguments", output)
        Assert.DoesNotContain("dsmith", output)
        Assert.Contains("Add or Remove requires 2 arguments", log)

        output = Run(Nothing, log, "viewmembers", "SalesReps", "extra")
        Assert.Contains("ClearAll or ViewMembers requires 1 argument", output)
        Assert.DoesNotContain("MEMBERS OF", output)
        Assert.Contains("ClearAll or ViewMembers requires 1 argument", log)
    End Sub

End Class
