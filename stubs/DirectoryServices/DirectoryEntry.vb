' Stands in for Active Directory and ADSI: an entry of the LDIF directory that DIRECTORY_LDIF names,
' and the ADSI group methods IsMember, Add, Remove and Members.
Public Class DirectoryEntry
    Implements IDisposable

    Private ReadOnly dn As String

    ' Binds to the current domain.
    Public Sub New()
        dn = String.Empty
    End Sub

    ' Binds to a member as Invoke("Members") yields it: its ADsPath.
    Public Sub New(ByVal adsObject As Object)
        dn = Directory.Find(Directory.Load(), CStr(adsObject))(0)(1)
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return "LDAP://" & dn
        End Get
    End Property

    ' The first RDN of the dn, e.g. "CN=Dave Smith".
    Public ReadOnly Property Name As String
        Get
            Return Regex.Match(dn, "^(?:\\.|[^,])*").Value
        End Get
    End Property

    Public ReadOnly Property Properties(ByVal propertyName As String) As PropertyValueCollection
        Get
            Return Directory.Values(Directory.Find(Directory.Load(), dn), propertyName)
        End Get
    End Property

    ' Calls an ADSI group method. As through IDispatch, an error reaches the caller wrapped, with
    ' the directory's own error as InnerException.
    Public Function Invoke(ByVal methodName As String, ByVal ParamArray args() As Object) As Object
        Try
            Dim entries = Directory.Load()
            Dim group = Directory.Find(entries, dn)
            Dim memberDn As String = If(args Is Nothing OrElse args.Length = 0, Nothing, Directory.DnOf(CStr(args(0))))
            Dim isMember As Boolean = group.Exists(Function(a) Directory.Has(a, "member", memberDn))
            Select Case methodName.ToLowerInvariant()
                Case "ismember"
                    Return isMember
                Case "members"
                    Return Directory.Values(group, "member").Select(Function(v) "LDAP://" & CStr(v)).ToList()
                Case "add"
                    If isMember Then Throw New InvalidOperationException("The object already exists.")
                    group.Add({"member", Directory.Find(entries, memberDn)(0)(1)})
                Case "remove"
                    If Not isMember Then Throw New InvalidOperationException("The server is unwilling to process the request.")
                    group.RemoveAll(Function(a) Directory.Has(a, "member", memberDn))
                Case Else
                    Throw New MissingMethodException("Unknown name: " & methodName)
            End Select
            Directory.Save(entries)
            Return Nothing
        Catch ex As Exception
            Throw New Reflection.TargetInvocationException(ex)
        End Try
    End Function

    ' Nothing stays open between calls: each one reads the file anew.
    Public Sub Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

End Class
