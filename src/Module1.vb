Imports System.DirectoryServices

Module Module1

    Dim LogFilePath As String

    Sub Main()

        ' The log sits in the executable's folder, so the running account needs write access
        ' there.
        LogFilePath = IO.Path.Combine(My.Application.Info.DirectoryPath, "DL-Log.txt")

        ' ArgChecks also returns False after printing help, so "/?" requests end here without
        ' touching the directory.
        If ArgChecks() = True Then

            Dim ActionType As String        'Set to the action type (ADD, REMOVE, CLEARALL, VIEWMEMBERS)
            Dim GroupNames() As String = Nothing      'Set to the specified group or DL name or names
            Dim UsernameToAdd As String = String.Empty      'Set to the username to add to (or remove from) the groups (specific to the ADD and REMOVE actions only)

            ' Lower-casing makes the action case-insensitive. ArgChecks has already rejected any
            ' other action and any wrong argument count, so the indexes below exist.
            ActionType = My.Application.CommandLineArgs(0).ToLower         'Set action type to the first parameter

            If ActionType = "add" OrElse ActionType = "remove" Then         'Set parameters for a add or remove action
                UsernameToAdd = My.Application.CommandLineArgs(1)
                ' Names are split only on commas, and spaces around a comma stay part of the name.
                ' An empty entry from consecutive or trailing commas is still processed as a group
                ' name.
                GroupNames = My.Application.CommandLineArgs(2).Split(",")
            ElseIf ActionType = "clearall" OrElse ActionType = "viewmembers" Then       'Set parameters for a ClearAll or ViewMembers action
                GroupNames = My.Application.CommandLineArgs(1).Split(",")

                Console.WriteLine("IMPORTANT NOTE:" & vbNewLine & "Users that have the specified group as their Primary Group will not be included" & vbNewLine & vbNewLine)

            End If

            'Set up directory searcher object
            Using ds As New DirectorySearcher                       'Creates a new DirectorySearcher object that will be used to locate objects within the domain
                ' With no path, the entry binds to the current domain under the credentials of the
                ' user running the program.
                Using de As New DirectoryEntry                      'Create new de searcher object, used to get default naming context
                    ds.SearchRoot = de                                  'Set the root of the search to the default naming context
                    ds.SearchScope = SearchScope.Subtree                'Set scope of the search to subtree (will search entire domain)
                    ds.PageSize = 1000                                  'Set the page size to 1000 so that paged searching is used and more than 1000 results can be returned

                    Dim UserADSPath As String = String.Empty            'Will be set the the ADSPath of the specified user
                    Dim UserPrimaryGroup As Integer = 0                 'Will be set to the primary group ID of the specified user

                    'If adding or removing a user, check that the user exists by performing a search for the username
                    If ActionType = "add" OrElse ActionType = "remove" Then
                        Try
                            ds.PropertiesToLoad.Add("primaryGroupID") 'Set directory searcher to return primaryGroupID attribute (need this for assigning primary group - cannot modify the member attribute of the primary group)
                            ' Escaping keeps characters such as * and ( in a username from
                            ' changing the filter. Without it, a name like "ab*" would match every
                            ' account starting with "ab".
                            ds.Filter = "(sAMAccountName=" & EscapeLdapFilterValue(UsernameToAdd) & ")"        'Filter the search to only find an object with a samAccountName that matches UsernameToAdd (the username supplied in the command line parameters)
                            Dim srUser As SearchResult = ds.FindOne()                   'Excecute the search. FindOne means that the search will stop as soon as one result is found. This is ok because usernames are unique in the domain anyway
                            If srUser Is Nothing Then       'If nothing is returned in the search then then user specified in the command line args does not exist 
                                WriteToLog("Could not find user with username " & UsernameToAdd & " in the domain", True)
                                ' Exiting here still disposes the searcher and root entry through
                                ' the Using blocks. No group is touched when the user lookup
                                ' fails.
                                Exit Sub
                            End If
                            UserADSPath = srUser.Path                                   'Set the UserADSPath variable to the path of the user (distinguished name of the user account) from the search result. This is needed later to add the user as a member of the specified groups
                            ' If the search result has no primaryGroupID value, indexing (0)
                            ' throws. The Catch below then logs the error and exits before any
                            ' group is processed.
                            UserPrimaryGroup = srUser.Properties("primaryGroupID")(0)   'Set the UserPrimaryGroup variable to the primary group ID, returned by the search. This is needed to check if the group is the users primary group
                        Catch ex As Exception                           'Catch any exceptions thrown whilst trying to find the user
                            WriteToLog("Error finding user with username " & UsernameToAdd & ": " & ex.Message.Trim, True)
                            Exit Sub
                        End Try
                    End If

                    'Loop through all of the group names specified in the command line and peform the specified command for each
                    For i As Integer = 0 To GroupNames.Length - 1

                        Dim GroupDE As DirectoryEntry = Nothing          'Declare the directoryentry object that will be used to manipulate the group membership

                        Try
                            ' The same searcher is reused for every group, so only the filter
                            ' changes and PropertiesToLoad keeps what was added for the user
                            ' search. When several groups share a CN, FindOne returns just one of
                            ' them.
                            ds.Filter = "(&(ObjectClass=Group)(CN=" & EscapeLdapFilterValue(GroupNames(i)) & "))"          'Filter the search to only find objects with an objectclass of group and cn equal to the current GroupNames value. If the CN is found then this will be returned.
                            Try
                                Dim srGroup As SearchResult = ds.FindOne()              'Search the domain for the group name specified by GroupNames(i) and catch the results in a searchresult object. If more than one object is found, only the first result will be returned
                                If srGroup Is Nothing Then             'If srGroup is nothing then no object with a cn equal to GroupNames(i) exists in the domain
                                    WriteToLog("ERROR: Unable to find group named " & GroupNames(i) & " in the domain" & vbNewLine, True)
                                    ' GoTo jumps to the end of the outer Try, skipping any
                                    ' membership change. Finally still runs, and the loop
                                    ' continues with the next group, so one missing group does not
                                    ' stop the rest.
                                    GoTo AddRemMsg
                                End If
                                GroupDE = srGroup.GetDirectoryEntry()         'Group found, get the directory entry of the object and put this into GroupDE
                            Catch ex As Exception
                                WriteToLog("Error encountered whilst trying to find group " & GroupNames(i) & " : " & ex.Message.Trim, True)
                                GoTo AddRemMsg
                            End Try

                            'Now begin processing manipulating group membership values - in all cases the variable 'GroupDE' is set to the directory entry of the group object and membership will be manipulated on this directory entry object
                            If ActionType = "add" Then      'IF the specified action type was add, add the specified username to the group

                                'Add user to group (member of is represented differently depending on whether the member is a primary group member or not).
                                Try
                                    ' OrElse short-circuits, so the SID comparison runs only when
                                    ' IsMember returns false. Primary group membership is held in
                                    ' the user's primaryGroupID rather than the group's member
                                    ' attribute, so IsMember alone does not report it.
                                    If CBool(GroupDE.Invoke("IsMember", UserADSPath)) = True OrElse IsPrimaryGroup(GroupDE, UserPrimaryGroup) = True Then   'Check if the user is already a member of the group by calling the IsMember method. If this is true then the specified user is already a member of the group
                                        'User is already a member of the specified group, write this to the log
                                        WriteToLog(UsernameToAdd & " is already a member of the group " & GroupNames(i), True)
                                    Else                    'User is not already a member of the specified group (either directly or via the primaryGroupId), so add
                                        GroupDE.Invoke("Add", UserADSPath)
                                        WriteToLog(UsernameToAdd & " added to " & GroupNames(i) & " successfully", True)
                                    End If
                                    ' Closing and clearing GroupDE here means the Finally block does not
                                    ' close it a second time.
                                    GroupDE.Close()
                                    GroupDE = Nothing         'Make GroupDE null now that we've finished with it
                                Catch ex As Exception       'Catch any errors adding the user to the group
                                    ' Invoke goes through reflection, so errors from the directory
                                    ' arrive wrapped. The inner exception, when present, carries
                                    ' the directory's own message.
                                    If ex.InnerException Is Nothing Then
                                        WriteToLog("Erorr adding " & UsernameToAdd & " to " & GroupNames(i) & " : " & ex.Message.Trim, True)
                                    Else
                                        WriteToLog("Error adding " & UsernameToAdd & " to " & GroupNames(i) & " : " & ex.InnerException.Message.Trim, True)
                                    End If
                                End Try

                            ElseIf ActionType = "remove" Then       'IF the specificed action type was remove, remove the specified username from the specified group

                                'Remove the user from the group (user account will be removed from 'member of' attribute unless they are a member via their primary group)
                                Try
                                    ' The primary group test comes before IsMember so that a user
                                    ' who belongs only through primaryGroupID gets the "cannot
                                    ' remove" message, not "not a member".
                                    If IsPrimaryGroup(GroupDE, UserPrimaryGroup) = True Then  'Check if the specified group is the user's primary group IF so then the user cannot be removed from the group
                                        WriteToLog("Cannot remove " & UsernameToAdd & " from " & GroupNames(i) & " because this is the user's primary group", True)
                                    ElseIf CBool(GroupDE.Invoke("IsMember", UserADSPath)) = False Then    'Check if the user is not a member of the specified group. If this is the case then remooval is not necessary as the user is not already a member. If this is true then do not do anything
                                        WriteToLog(UsernameToAdd & " is not a member of the group " & GroupNames(i), True)
                                    Else                                    'In all other cases (typically user is a member via the member of attribute) then remove the user from the specified group
                                        GroupDE.Invoke("Remove", UserADSPath)
                                        WriteToLog(UsernameToAdd & " removed from " & GroupNames(i) & " successfully", True)
                                    End If
                                    GroupDE.Close()
                                    GroupDE = Nothing         'Make GroupDE null now that we've finished with it
                                Catch ex As Exception       'Catch any errors encountered whilst trying to remove the specified user from the group
                                    If ex.InnerException Is Nothing Then
                                        WriteToLog("Error removing " & UsernameToAdd & " from group " & GroupNames(i) & " : " & ex.Message.Trim, True)
                                    Else
                                        WriteToLog("Error removing " & UsernameToAdd & " from group " & GroupNames(i) & " : " & ex.InnerException.Message.Trim, True)
                                    End If
                                End Try

                            ElseIf ActionType = "clearall" OrElse ActionType = "viewmembers" Then

                                ' The header is printed only for viewmembers; clearall writes
                                ' per-member lines through WriteToLog instead.
                                If ActionType = "viewmembers" Then
                                    Console.WriteLine("MEMBERS OF " & GroupNames(i).ToUpper)
                                    Console.WriteLine("===================================")
                                End If

                                'Enumerate all members of the specified group, using the ADSPaths returned to delete every user from the group specified by iterating through every item. The group may be empty, in which case the for each loop will just end immediately.
                                Try
                                    ' Members excludes accounts whose primaryGroupID points at
                                    ' this group, which is why the notes at startup and below
                                    ' mention primary groups. An empty group gives no iterations.
                                    Dim Members As Object = GroupDE.Invoke("Members", Nothing)      'Get the member attribute - this returns an array containing the ADSPath to each member of the group
                                    Dim CurrentMemberUsername As String = String.Empty
                                    Dim AtLeastOneResult As Boolean = False
                                    For Each CurrentMember In Members
                                        ' The reset happens before the lookup so that an error on
                                        ' this member is never reported under the previous
                                        ' member's name.
                                        CurrentMemberUsername = String.Empty           'Set to empty in case the erorr occurs before the name of the current user is returned
                                        AtLeastOneResult = True
                                        Try
                                            Using userde As New DirectoryEntry(CurrentMember)               'Get a Directory Entry object for the current member (using the ADSPath returned in the Members array)
                                                ' Name returns the relative name with its "CN="
                                                ' prefix, so removing three characters leaves the
                                                ' display name. For example, "CN=Dave Smith" becomes
                                                ' "Dave Smith".
                                                CurrentMemberUsername = userde.Name.Remove(0, 3)        'Get the username (common name) of the current member from the directory entry that we have got - start the string at index 3 so we don't get the "CN=" in the username
                                                If ActionType = "clearall" Then                              'IF action type is to clear all users, remove using the specified ADSPath
                                                    Console.WriteLine("Removing " & CurrentMemberUsername & " from " & GroupNames(i) & "...", True)
                                                    ' Each member is removed by its own Invoke. A
                                                    ' failure is caught per member, logged, and the loop
                                                    ' carries on with the next one.
                                                    GroupDE.Invoke("Remove", userde.Path)                          'Remove the user from the group. The 'Remove' method automatically writes the changes back to the directory
                                                    WriteToLog(CurrentMemberUsername & " removed from group " & GroupNames(i) & " successfully", True) 'Write the results to the log and to the console
                                                ElseIf ActionType = "viewmembers" Then
                                                    Console.WriteLine(CurrentMemberUsername)
                                                End If
                                                userde.Close()
                                            End Using
                                        Catch ex As Exception
                                            If CurrentMemberUsername = String.Empty Then
                                                WriteToLog("Error removing a member from " & GroupNames(i) & " : " & ex.Message.Trim, True)
                                            Else
                                                WriteToLog("Error removing " & CurrentMemberUsername & " from " & GroupNames(i) & " : " & ex.Message.Trim, True)
                                            End If
                                        End Try
                                    Next
                                    ' The flag is set on the first member seen, even if acting on
                                    ' that member then failed. The message therefore appears only
                                    ' when enumeration produced nothing.
                                    If AtLeastOneResult = False Then
                                        WriteToLog(GroupNames(i) & " has no members that are not using this group as their Primary Group", True)
                                    End If
                                Catch ex As Exception
                                    WriteToLog("Error enumerating members of group " & GroupNames(i) & " : " & ex.Message.Trim, True)
                                End Try
                                ' A blank line separates the output of one group from the next.
                                Console.WriteLine(String.Empty)
                            End If

AddRemMsg:
                        Catch ex As Exception
                            WriteToLog("Unexpected error: " & ex.Message.Trim, True)
                        Finally                 'Make sure that the object is closed correctly after every iteration of the loop
                            ' Finally runs on the normal path, after GoTo, and after an exception,
                            ' so the group entry is released once per iteration whichever way the
                            ' body ended.
                            If GroupDE IsNot Nothing Then
                                GroupDE.Close()
                                GroupDE = Nothing
                            End If
                        End Try
                    Next
                End Using
            End Using

        Else            'Argument checks returned false - errors have already been written to the log so no need to write them again here
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Converts filter metacharacters to backslash-hex escapes. For example, "a*(b)" becomes
    ''' "a\2a\28b\29". A null value yields an empty string; all other characters pass through
    ''' unchanged.
    ''' </summary>
    Private Function EscapeLdapFilterValue(ByVal value As String) As String

        'Escapes the characters that have a special meaning in an LDAP search filter
        If value Is Nothing Then Return String.Empty
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "\"c : sb.Append("\5c")
                Case "*"c : sb.Append("\2a")
                Case "("c : sb.Append("\28")
                Case ")"c : sb.Append("\29")
                Case ChrW(0) : sb.Append("\00")
                Case Else : sb.Append(ch)
            End Select
        Next
        Return sb.ToString()

    End Function

    Private Function IsPrimaryGroup(ByVal GroupDE As DirectoryEntry, ByVal AccountPrimaryGroupID As Integer) As Boolean

        'Validates if the specified group (as specified in the GroupDE directory entry object) is the users primary group (as specified by the UserPrimaryGroup ID). Returns true if so, false if not

        Try
            Dim groupSidBytes As Byte() = CType(GroupDE.Properties("objectSid").Value, Byte())      'Retrieves the SID of the specified group into a byte array 
            Dim groupSid As New System.Security.Principal.SecurityIdentifier(groupSidBytes, 0)             'Creates a SecurityIdentifier object from the SID of the specified group
            ' Group SIDs end in the group's relative identifier, and primaryGroupID holds that
            ' same number. For example, a group SID ending in -1105 matches an account whose
            ' primaryGroupID is 1105; the comparison uses only the last dash-separated part of the
            ' string form.
            Dim sidParts As String() = groupSid.Value.Split("-"c)                                        'Splits the SID into its individual componenets. For example the last number of any user's SID is the user identifier, therefore a user might have a SID of S-1-5-21-xxxxxxxxx-xxxxxxxxxx-xxxxxxxxxx-1001

            'Now if the last entry of the SID (identified by the index of the last member of the array, SID.length - 1) matches the primaryGroupID of the account, then the specified group is the primary group (the last number of a group that is a primary group of an item is the same number as the primary Group ID for that object)
            IsPrimaryGroup = (AccountPrimaryGroupID = CInt(sidParts(sidParts.Length - 1)))
        Catch ex As Exception
            ' Any failure here (objectSid missing, not a byte array, or a non-numeric last part)
            ' becomes an ApplicationException. The caller's Catch logs it as an error for that one
            ' group, and the loop moves on.
            Throw New ApplicationException("Error comparing SID of group to account primary group ID: " & ex.Message)
        End Try

    End Function

    Private Function ArgChecks() As Boolean

        Console.WriteLine(vbNewLine & "DLManage - Developed by Jalrano Mirabex" & vbNewLine & "Version: " & My.Application.Info.Version.ToString() & vbNewLine & "http://www.prinovan.example" & vbNewLine)

        'Check the arguments passed to the application via the command line are all valid

        Try
            'Set help message
            Dim helpmsg As String = vbNewLine & "DLManage.exe accepts the following commands:" & vbNewLine & vbNewLine & _
            "ADD" & vbNewLine & _
            "REMOVE" & vbNewLine & _
            "CLEARALL" & vbNewLine & _
            "VIEWMEMBERS" & vbNewLine & vbNewLine & _
            "For more information on any of the commands above, type DLMANAGE COMMANDNAME /?"

            'If no arguments are specified, display help message
            If My.Application.CommandLineArgs.Count < 2 Then            'If LESS than two arguments, then the minimum requirements are not met
                ' Help goes only to the console, while the log file records that help was shown.
                Console.WriteLine(helpmsg)
                WriteToLog("DLManage with less than 2 arguments displays the command help screen", False)
                Return False
            End If


            Dim ActionType As String = My.Application.CommandLineArgs(0).ToLower()    'Set the action type to the value of the first parameter entry
            'Verify the first parameter for a valid action is specified
            If ActionType <> "add" AndAlso ActionType <> "remove" AndAlso ActionType <> "clearall" AndAlso ActionType <> "viewmembers" Then
                WriteToLog("Error: Invalid parameter used for first argument. Run DLManage with no arguments to see help.", True)
                Return False
            End If

            'First argument is valid, now check the second argument
            Dim ArgTwo As String = My.Application.CommandLineArgs(1)

            'If the second argument is /? then display a help message for this command type
            If ArgTwo = "/?" Then
                If ActionType = "add" Then
                    Console.WriteLine(vbNewLine & "Adds a user to the distribution lists or security groups specified" & vbNewLine & "DLManage.exe Add [Username] [GroupName]" & vbNewLine & vbNewLine & "Example:  DLManage.exe Add dsmith SalesReps" & vbNewLine & vbNewLine & "Multiple group/DL names can be specified by seperating the group names with a comma (no space before or after the comma)" & vbNewLine & "Note that all group/DL names specified that contain spaces in their name must be enclosed in speech marks")
                    Return False
                ElseIf ActionType = "remove" Then
                    Console.WriteLine(vbNewLine & "Removes a user from the specified distribution list or security group" & vbNewLine & "DLManage.exe Remove [Username] [GroupName]" & vbNewLine & vbNewLine & "Example:  DLManage.exe Remove dsmith SalesReps" & vbNewLine & vbNewLine & "Multiple group/DL names can be specified by seperating the group names with a comma (no space before or after the comma)" & vbNewLine & "Note that all group/DL names specified that contain spaces in their name must be enclosed in speech marks")
                    Return False
                ElseIf ActionType = "clearall" Then
                    Console.WriteLine(vbNewLine & "Removes all users from the specified security group or distribution list" & vbNewLine & "DLManage.exe ClearAll [GroupName]" & vbNewLine & vbNewLine & "Example:  DLManage.exe ClearAll ""Accounts Users""" & vbNewLine & vbNewLine & "Multiple group/DL names can be specified by seperating the group names with a comma (no space before or after the comma)" & vbNewLine & "Note that all group/DL names specified that contain spaces in their name must be enclosed in speech marks")
                    Return False
                ElseIf ActionType = "viewmembers" Then
                    Console.WriteLine(vbNewLine & "Outputs the names of all members of the specified security group or distribution list to the console window" & vbNewLine & "DLManage.exe ViewMembers [GroupName]" & vbNewLine & vbNewLine & "Example:  DLManage.exe ViewMembers ""Accounts Users""" & vbNewLine & vbNewLine & "Multiple group/DL names can be specified by seperating the group names with a comma (no space before or after the comma)" & vbNewLine & "Note that all group/DL names specified that contain spaces in their name must be enclosed in speech marks")
                    Return False
                End If
            End If

            'If the action is an Add or Remove, then the second argument is the username to add to the group(s). Check that two parameters are specified as the min requirements for adding or removing a user from a group are only a username and group name
            If ActionType = "add" OrElse ActionType = "remove" Then
                ' Exactly three arguments are required, so extra arguments are rejected as well as
                ' missing ones.
                If My.Application.CommandLineArgs.Count <> 3 Then
                    WriteToLog("Not enough command line arguments specified - Add or Remove requires 2 arguments (username and group name)", True)
                    Return False            'Returns false if less than 3 arguments
                End If

            ElseIf ActionType = "clearall" OrElse ActionType = "viewmembers" Then
                ' Exactly two arguments are required here; anything else is rejected.
                If My.Application.CommandLineArgs.Count <> 2 Then
                    WriteToLog("Not enough command line arguments specified - ClearAll or ViewMembers requires 1 argument (group name)", True)
                    Return False            'Returns false if less than 2 arguments
                End If
            End If

        Catch ex As Exception
            WriteToLog("Error checking arguments: " & ex.Message.Trim, True)
            Return False        'Argument checks failed so return false
        End Try

        Return True         'All checks succesful, return true

    End Function

    Private Sub WriteToLog(ByVal text As String, ByVal WriteToConsole As Boolean)
        ' Console output is written before the file attempt, so the console shows the message even
        ' if the log write fails.
        If WriteToConsole = True Then Console.WriteLine(text)        'Write the text to the console if specified
        Try
            ' Appends one timestamped line per call. Text is trimmed, so leading or trailing line
            ' breaks in a message are not kept in the file.
            My.Computer.FileSystem.WriteAllText(LogFilePath, Now.ToString() & "  " & text.Trim & vbNewLine, True)
        Catch ex As Exception
            ' A log file failure is reported on the console only and never stops the action being
            ' logged.
            Console.WriteLine("Error writing to log file: " & ex.Message.Trim())
        End Try
    End Sub

End Module
