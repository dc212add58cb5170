' Stands in for Active Directory and ADSI: a search of the LDIF directory that DIRECTORY_LDIF names.
Public Class DirectorySearcher
    Implements IDisposable

    ' The root is always the current domain, searched whole, and FindOne needs no paging.
    Public Property SearchRoot As DirectoryEntry
    Public Property SearchScope As SearchScope
    Public Property PageSize As Integer
    Public Property Filter As String
    Public ReadOnly Property PropertiesToLoad As New Specialized.StringCollection

    Public Function FindOne() As SearchResult
        Dim entry = Directory.Search(Directory.Load(), Filter).FirstOrDefault()
        Return If(entry Is Nothing, Nothing, New SearchResult(entry))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class SearchResult

    Private ReadOnly entry As List(Of String())

    Friend Sub New(ByVal entry As List(Of String()))
        Me.entry = entry
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return "LDAP://" & entry(0)(1)
        End Get
    End Property

    Public ReadOnly Property Properties(ByVal propertyName As String) As PropertyValueCollection
        Get
            Return Directory.Values(entry, propertyName)
        End Get
    End Property

    Public Function GetDirectoryEntry() As DirectoryEntry
        Return New DirectoryEntry(Path)
    End Function

End Class
