Imports System.IO
Imports Xunit

' The four jobs on a copy of stubs/directory.ldif, read back afterwards to see the change written.
Public Class DirectoryTests

    ' The block of the LDIF whose cn is given.
    Private Shared Function Group(ldif As String, cn As String) As String
        ' Blocks are split at blank lines, the separator Directory.Save writes; the cn line needs
        ' a line feed on both sides, so SalesReps cannot match a longer cn, and Single throws
        ' unless exactly one block matches.
        Return File.ReadAllText(ldif).Split({vbLf & vbLf}, StringSplitOptions.None).Single(Function(b) b.Contains(vbLf & "cn: " & cn & vbLf))
    End Function

    <Fact>
    Public Sub AddDoesEveryGroupThatExists()
        Dim ldif As String = NewDirectory()
        Dim log As String = Nothing
        ' The second argument is a comma-separated list of groups; a missing group is reported
        ' without stopping the add to SalesReps.
        Dim output As String = Run(ldif, log, "add", "dsmith", "SalesReps,NoSuchGroup")
        Assert.Contains("dsmith added to SalesReps successfully", output)
        Assert.Contains("ERROR: Unable to find group named NoSuchGroup in the domain", output)
        Assert.Contains("dsmith added to SalesReps successfully", log)
        Assert.Contains("member: CN=Dave Smith,OU=Staff,DC=example,DC=com", Group(ldif, "SalesReps"))
    End Sub

    <Fact>
    Public Sub RemoveTakesTheUserOut()
        Dim ldif As String = NewDirectory()
        Dim log As String = Nothing
        Assert.Contains("jdoe removed from SalesReps successfully", Run(ldif, log, "remove", "jdoe", "SalesReps"))
        Assert.Contains("jdoe removed from SalesReps successfully", log)
        Assert.DoesNotContain("Jane Doe", Group(ldif, "SalesReps"))
        ' Ken Lee staying shows that only jdoe's member value was removed, not every member line.
        Assert.Contains("Ken Lee", Group(ldif, "SalesReps"))
    End Sub

    <Fact>
    Public Sub ClearAllRemovesEveryMember()
        Dim ldif As String = NewDirectory()
        Dim log As String = Nothing
        Dim output As String = Run(ldif, log, "clearall", "SalesReps")
        Assert.Contains("Removing Jane Doe from SalesReps...", output)
        Assert.Contains("Jane Doe removed from group SalesReps successfully", log)
        Assert.Contains("Ken Lee removed from group SalesReps successfully", log)
        ' Every member line is gone from the block, while the log gets one line per removed
        ' member.
        Assert.DoesNotContain("member:", Group(ldif, "SalesReps"))
    End Sub

    <Fact>
    Public Sub ViewMembersListsTheNames()
        Dim ldif As String = NewDirectory()
        Dim log As String = Nothing
        Dim output As String = Run(ldif, log, "viewmembers", "Accounts Users")
        ' The exact text is checked, with bare line feeds, the heading in capitals and the rule
        ' line, and the names in this order.
        Assert.Contains("MEMBERS OF ACCOUNTS USERS" & vbLf & "===================================" & vbLf & "Dave Smith" & vbLf & "Jane Doe" & vbLf, output)
        ' Viewing leaves the file identical to the sample.
        Assert.Equal(File.ReadAllText(Sample), File.ReadAllText(ldif))
    End Sub

    <Fact>
    Public Sub MembershipRules()
        Dim ldif As String = NewDirectory()
        Dim log As String = Nothing
        Assert.Contains("jdoe is already a member of the group SalesReps", Run(ldif, log, "add", "jdoe", "SalesReps"))
        ' The next check names Support as abrown's primary group; adding to it must still report
        ' an existing membership.
        Assert.Contains("abrown is already a member of the group Support", Run(ldif, log, "add", "abrown", "Support"))
        Assert.Contains("Cannot remove abrown from Support because this is the user's primary group", Run(ldif, log, "remove", "abrown", "Support"))
        Assert.Contains("dsmith is not a member of the group SalesReps", Run(ldif, log, "remove", "dsmith", "SalesReps"))
        Assert.Contains("dsmith is not a member of the group SalesReps", log)
        ' None of these four runs may write to the directory.
        Assert.Equal(File.ReadAllText(Sample), File.ReadAllText(ldif))
    End Sub

    <Fact>
    Public Sub LookupRules()
        Dim ldif As String = NewDirectory()
        Dim log As String = Nothing
        Assert.Contains("Could not find user with username nobody in the domain", Run(ldif, log, "add", "nobody", "SalesReps"))
        ' The stub's search treats an unescaped * as a wildcard, so ds* would match dsmith; the
        ' not-found message requires the name to reach the filter escaped.
        Assert.Contains("Could not find user with username ds* in the domain", Run(ldif, log, "add", "ds*", "SalesReps"))
        Assert.Contains("ERROR: Unable to find group named Sales* in the domain", Run(ldif, log, "viewmembers", "Sales*"))
        ' Projects is found, yet no member is listed apart from users whose primary group it is.
        Assert.Contains("Projects has no members that are not using this group as their Primary Group", Run(ldif, log, "viewmembers", "Projects"))
        ' With no directory set, the stub's No directory error text is shown after the user name,
        ' and logged too.
        Assert.Contains("Error finding user with username dsmith: No directory", Run(Nothing, log, "add", "dsmith", "SalesReps"))
        Assert.Contains("Error finding user with username dsmith: No directory", log)
    End Sub

End Class
