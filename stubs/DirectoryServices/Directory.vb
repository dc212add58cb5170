' Stands in for Active Directory and ADSI. The current domain is the LDIF file named by the
' environment variable DIRECTORY_LDIF: one entry a block, blank lines between, "name: value" lines.
' Every call reads the file anew, and a change to a group writes it back at once.
Friend Module Directory

    Friend Function Load() As List(Of List(Of String()))
        Dim file As String = Environment.GetEnvironmentVariable("DIRECTORY_LDIF")
        If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then
            Throw New InvalidOperationException("No directory: DIRECTORY_LDIF must name an LDIF file (now '" & file & "')")
        End If
        Dim entries As New List(Of List(Of String()))
        Dim current As List(Of String()) = Nothing
        For Each line As String In IO.File.ReadAllLines(file)
            If line.Trim() = String.Empty Then
                current = Nothing
            ElseIf Not line.StartsWith("#") Then
                If current Is Nothing Then
                    current = New List(Of String())
                    entries.Add(current)
                End If
                Dim colon As Integer = line.IndexOf(":"c)
                current.Add({line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim()})
            End If
        Next
        Return entries
    End Function

    Friend Sub Save(ByVal entries As List(Of List(Of String())))
        Dim blocks = entries.Select(Function(e) String.Join(vbLf, e.Select(Function(a) a(0) & ": " & a(1))))
        IO.File.WriteAllText(Environment.GetEnvironmentVariable("DIRECTORY_LDIF"), String.Join(vbLf & vbLf, blocks) & vbLf)
    End Sub

    ' The entry whose dn an ADsPath ("LDAP://" followed by the dn) or a dn names.
    Friend Function Find(ByVal entries As List(Of List(Of String())), ByVal path As String) As List(Of String())
        Dim dn As String = DnOf(path)
        Dim entry = entries.Find(Function(e) String.Equals(e(0)(1), dn, StringComparison.OrdinalIgnoreCase))
        If entry Is Nothing Then Throw New InvalidOperationException("There is no such object on the server.")
        Return entry
    End Function

    Friend Function DnOf(ByVal path As String) As String
        If path IsNot Nothing AndAlso path.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase) Then Return path.Substring(7)
        Return path
    End Function

    Friend Function Has(ByVal attribute As String(), ByVal name As String, ByVal value As String) As Boolean
        Return String.Equals(attribute(0), name, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(attribute(1), value, StringComparison.OrdinalIgnoreCase)
    End Function

    ' An attribute's values as AD hands them out: objectSid in binary form, primaryGroupID as an Integer.
    Friend Function Values(ByVal entry As List(Of String()), ByVal name As String) As PropertyValueCollection
        Dim result As New PropertyValueCollection
        For Each attribute In entry.Where(Function(a) String.Equals(a(0), name, StringComparison.OrdinalIgnoreCase))
            Select Case name.ToLowerInvariant()
                Case "objectsid"
                    Dim sid As New Security.Principal.SecurityIdentifier(attribute(1))
                    Dim bytes(sid.BinaryLength - 1) As Byte
                    sid.GetBinaryForm(bytes, 0)
                    result.Add(bytes)
                Case "primarygroupid"
                    result.Add(CInt(attribute(1)))
                Case Else
                    result.Add(attribute(1))
            End Select
        Next
        Return result
    End Function

    Private Const FilterItem As String = "\((?<attr>[A-Za-z][\w-]*)=(?<value>(?:[^()\\]|\\[0-9A-Fa-f]{2})*)\)"

    ' The entries that a filter of the form (attr=value) or (&(attr=value)(attr=value)...) finds.
    ' In a value, \XX is the character with that hex code and an unescaped * is a wildcard.
    Friend Function Search(ByVal entries As List(Of List(Of String())), ByVal filter As String) As IEnumerable(Of List(Of String()))
        If filter Is Nothing OrElse Not Regex.IsMatch(filter, "^(?:" & FilterItem & "|\(&(?:" & FilterItem & ")+\))$") Then
            Throw New ArgumentException("The " & filter & " search filter is invalid.")
        End If
        Dim tests As New List(Of Func(Of List(Of String()), Boolean))
        For Each m As Match In Regex.Matches(filter, FilterItem)
            Dim name As String = m.Groups("attr").Value
            Dim pattern As String = "^" & Regex.Replace(m.Groups("value").Value, "\\([0-9A-Fa-f]{2})|\*|[^\\*]+",
                Function(p) If(p.Value = "*", ".*", Regex.Escape(If(p.Groups(1).Success, ChrW(Convert.ToInt32(p.Groups(1).Value, 16)).ToString(), p.Value)))) & "$"
            tests.Add(Function(e) e.Exists(Function(a) String.Equals(a(0), name, StringComparison.OrdinalIgnoreCase) AndAlso
                Regex.IsMatch(a(1), pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)))
        Next
        Return entries.Where(Function(e) tests.All(Function(t) t(e)))
    End Function

End Module

' The values of one attribute; Value is the single value, an array of several, or Nothing.
Public Class PropertyValueCollection
    Inherits List(Of Object)

    Public ReadOnly Property Value As Object
        Get
            Return If(Count = 0, Nothing, If(Count = 1, Me(0), ToArray()))
        End Get
    End Property
End Class

Public Enum SearchScope
    Subtree = 2
End Enum
