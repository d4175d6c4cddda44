' Stand-in for the framework's System.DirectoryServices, the client side of ADSI, working on the
' directory file of DirectoryFile.vb. Only the members that the program calls are here.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace System.DirectoryServices

    Public Enum SearchScope
        Subtree = 2
    End Enum

    ''' <summary>
    ''' One directory object, bound by an ADsPath "LDAP://&lt;dns name&gt;/&lt;DN&gt;" ("LDAP://&lt;dns name&gt;"
    ''' is the domain root). Its properties are a cache: CommitChanges writes the changed ones.
    ''' </summary>
    Public Class DirectoryEntry
        Implements IDisposable

        Private ReadOnly mServer As String
        Private ReadOnly mDn As String
        Private mIsNew As Boolean
        Private ReadOnly mProperties As New PropertyCollection

        Public Sub New(ByVal path As String)
            Dim rest As String = path.Substring("LDAP://".Length)
            Dim slash As Integer = rest.IndexOf("/"c)
            If slash < 0 Then
                mServer = rest
                mDn = "DC=" & rest.Replace(".", ",DC=")
            Else
                mServer = rest.Substring(0, slash)
                mDn = rest.Substring(slash + 1)
            End If
            ' The directory file is read and the object is looked up right here, so a missing
            ' object throws at construction. The framework's DirectoryEntry binds only on first
            ' use, such as reading Properties.
            Dim entry As LdapEntry = DirectoryFile.Find(DirectoryFile.Load(), mDn)
            If entry Is Nothing Then Throw New COMException("There is no such object on the server.", &H80072030)
            mProperties.Fill(entry)
        End Sub

        Friend Sub New(ByVal server As String, ByVal entry As LdapEntry)
            mServer = server
            mDn = entry.Dn
            mProperties.Fill(entry)
        End Sub

        ''' <summary>An object that CommitChanges creates, as Children.Add makes it.</summary>
        Friend Sub New(ByVal server As String, ByVal dn As String, ByVal className As String)
            mServer = server
            mDn = dn
            mIsNew = True
            Dim rdnValue As String = Name.Substring(Name.IndexOf("="c) + 1)
            mProperties("objectClass").Value = New Object() {"top", className}
            mProperties("cn").Value = rdnValue
            mProperties("name").Value = rdnValue
            If className.Equals("user", StringComparison.OrdinalIgnoreCase) OrElse className.Equals("contact", StringComparison.OrdinalIgnoreCase) Then
                mProperties("objectCategory").Value = "person"
            End If
            ' A new user starts disabled, with no password required, as in a Windows domain.
            If className.Equals("user", StringComparison.OrdinalIgnoreCase) Then mProperties("userAccountControl").Value = "546"
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return "LDAP://" & mServer & "/" & mDn
            End Get
        End Property

        Friend ReadOnly Property Server As String
            Get
                Return mServer
            End Get
        End Property

        Friend ReadOnly Property Dn As String
            Get
                Return mDn
            End Get
        End Property

        ''' <summary>The relative name, e.g. "OU=Sales".</summary>
        Public ReadOnly Property Name As String
            Get
                Return mDn.Split(","c)(0)
            End Get
        End Property

        Public ReadOnly Property SchemaClassName As String
            Get
                Dim classes As List(Of Object) = mProperties("objectClass").Values
                Return CStr(classes(classes.Count - 1))
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyCollection
            Get
                Return mProperties
            End Get
        End Property

        Public ReadOnly Property Children As DirectoryEntries
            Get
                Return New DirectoryEntries(Me)
            End Get
        End Property

        Public Sub CommitChanges()
            Dim entries As List(Of LdapEntry) = DirectoryFile.Load()
            Dim entry As LdapEntry = DirectoryFile.Find(entries, mDn)
            If mIsNew Then
                If entry IsNot Nothing Then Throw New COMException("The object already exists.", &H80071392)
                If DirectoryFile.Find(entries, DirectoryFile.ParentOf(mDn)) Is Nothing Then Throw New COMException("There is no such object on the server.", &H80072030)
                entry = New LdapEntry With {.Dn = mDn}
                entries.Add(entry)
            ElseIf entry Is Nothing Then
                Throw New COMException("There is no such object on the server.", &H80072030)
            End If
            For Each changed As PropertyValueCollection In mProperties.ChangedValues
                If changed.Values.Count = 0 Then
                    entry.Attributes.Remove(changed.PropertyName)
                Else
                    entry.Attributes(changed.PropertyName) = New List(Of Object)(changed.Values)
                End If
                changed.Changed = False
            Next
            DirectoryFile.Save(entries)
            mIsNew = False
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, whereas the framework's Dispose releases the underlying ADSI
        ''' object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>The objects one level below an entry.</summary>
    Public Class DirectoryEntries
        Implements IEnumerable

        Private ReadOnly mParent As DirectoryEntry

        Friend Sub New(ByVal parent As DirectoryEntry)
            mParent = parent
        End Sub

        Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            Return New DirectoryEntry(mParent.Server, name & "," & mParent.Dn, schemaClassName)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return DirectoryFile.Load().Where(Function(e) e.Dn.Contains(",") AndAlso DirectoryFile.ParentOf(e.Dn).Equals(mParent.Dn, StringComparison.OrdinalIgnoreCase)) _
                .Select(Function(e) New DirectoryEntry(mParent.Server, e)).GetEnumerator()
        End Function

    End Class

    ''' <summary>The attributes of an entry; names match in any case.</summary>
    Public Class PropertyCollection

        Private ReadOnly mValues As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
            Get
                If Not mValues.ContainsKey(propertyName) Then mValues(propertyName) = New PropertyValueCollection(propertyName)
                Return mValues(propertyName)
            End Get
        End Property

        Public ReadOnly Property PropertyNames As ICollection
            Get
                Return mValues.Values.Where(Function(v) v.Values.Count > 0).Select(Function(v) v.PropertyName).ToList()
            End Get
        End Property

        Friend ReadOnly Property ChangedValues As List(Of PropertyValueCollection)
            Get
                Return mValues.Values.Where(Function(v) v.Changed).ToList()
            End Get
        End Property

        Friend Sub Fill(ByVal entry As LdapEntry)
            For Each attribute As KeyValuePair(Of String, List(Of Object)) In entry.Attributes
                Item(attribute.Key).Values.AddRange(attribute.Value)
            Next
        End Sub

    End Class

    ''' <summary>The values of one attribute.</summary>
    Public Class PropertyValueCollection
        Implements IEnumerable

        Friend ReadOnly PropertyName As String
        Friend ReadOnly Values As New List(Of Object)
        Friend Changed As Boolean

        Friend Sub New(ByVal propertyName As String)
            Me.PropertyName = propertyName
        End Sub

        ''' <summary>Nothing, the one value, or an array of all values. An array sets all values.</summary>
        Public Property Value As Object
            Get
                Select Case Values.Count
                    Case 0
                        Return Nothing
                    Case 1
                        Return Values(0)
                    Case Else
                        Return Values.ToArray()
                End Select
            End Get
            Set(ByVal value As Object)
                Values.Clear()
                If TypeOf value Is Object() Then
                    Values.AddRange(DirectCast(value, Object()))
                ElseIf value IsNot Nothing Then
                    Values.Add(value)
                End If
                Changed = True
            End Set
        End Property

        Public Function Add(ByVal value As Object) As Integer
            Values.Add(value)
            Changed = True
            Return Values.Count - 1
        End Function

        Public Sub Clear()
            Values.Clear()
            Changed = True
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Values.GetEnumerator()
        End Function

    End Class

    Public Class DirectorySearcher

        Private ReadOnly mSearchRoot As DirectoryEntry
        Public Property Filter As String = "(objectClass=*)"
        Public Property SearchScope As SearchScope = SearchScope.Subtree
        ''' <summary>
        ''' Stored but never read, because FindAll returns every match at once; the framework uses
        ''' it to page the results.
        ''' </summary>
        Public Property PageSize As Integer
        ''' <summary>
        ''' Ignored by FindAll, and SearchResult here carries no properties; the framework's results
        ''' hold only the attributes listed here, or all of them when the list is empty.
        ''' </summary>
        Public ReadOnly Property PropertiesToLoad As New Specialized.StringCollection

        Public Sub New(ByVal searchRoot As DirectoryEntry)
            mSearchRoot = searchRoot
        End Sub

        Public Sub New(ByVal searchRoot As DirectoryEntry, ByVal filter As String)
            Me.New(searchRoot)
            Me.Filter = filter
        End Sub

        Public Sub New(ByVal searchRoot As DirectoryEntry, ByVal filter As String, ByVal propertiesToLoad As String(), ByVal scope As SearchScope)
            Me.New(searchRoot, filter)
            If propertiesToLoad IsNot Nothing Then Me.PropertiesToLoad.AddRange(propertiesToLoad)
            SearchScope = scope
        End Sub

        ''' <summary>
        ''' Returns a List, not a SearchResultCollection, so callers cannot dispose the result as
        ''' they would in the framework.
        ''' </summary>
        Public Function FindAll() As List(Of SearchResult)
            Dim root As String = mSearchRoot.Dn
            ' The search root and every entry below it: Subtree is the only scope that the program asks for.
            Return DirectoryFile.Load().Where(Function(e) (e.Dn.Equals(root, StringComparison.OrdinalIgnoreCase) OrElse e.Dn.EndsWith("," & root, StringComparison.OrdinalIgnoreCase)) AndAlso SearchFilter.Matches(Filter, e)) _
                .Select(Function(e) New SearchResult(mSearchRoot.Server, e.Dn)).ToList()
        End Function

        ''' <summary>The first match, or Nothing.</summary>
        Public Function FindOne() As SearchResult
            Return FindAll().FirstOrDefault()
        End Function

    End Class

    Public Class SearchResult

        Private ReadOnly mPath As String

        Friend Sub New(ByVal server As String, ByVal dn As String)
            mPath = "LDAP://" & server & "/" & dn
        End Sub

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry(mPath)
        End Function

    End Class

    ''' <summary>LDAP search filters: &amp; | ! and attribute=value, where * stands for any text (alone: any value)
    ''' and \XX for one character. Values match in any case.</summary>
    Friend Module SearchFilter

        Public Function Matches(ByVal filter As String, ByVal entry As LdapEntry) As Boolean
            Dim position As Integer = 0
            Return Evaluate(filter.Trim(), position, entry)
        End Function

        Private Function Evaluate(ByVal filter As String, ByRef position As Integer, ByVal entry As LdapEntry) As Boolean
            If filter(position) <> "("c Then Throw New ArgumentException("The search filter is invalid.")
            position += 1
            Dim result As Boolean
            Select Case filter(position)
                Case "&"c, "|"c
                    Dim isAnd As Boolean = filter(position) = "&"c
                    position += 1
                    result = isAnd
                    While filter(position) = "("c
                        Dim part As Boolean = Evaluate(filter, position, entry)
                        result = If(isAnd, result And part, result Or part)
                    End While
                Case "!"c
                    position += 1
                    result = Not Evaluate(filter, position, entry)
                Case Else
                    Dim close As Integer = filter.IndexOf(")"c, position)
                    If close < 0 Then Throw New ArgumentException("The search filter is invalid.")
                    result = MatchItem(filter.Substring(position, close - position), entry)
                    position = close
            End Select
            If filter(position) <> ")"c Then Throw New ArgumentException("The search filter is invalid.")
            position += 1
            Return result
        End Function

        Private Function MatchItem(ByVal item As String, ByVal entry As LdapEntry) As Boolean
            ' Only equality, substrings and presence are understood. In an item such as
            ' (uSNChanged>=5) the name taken is "uSNChanged>", which no entry has, so the item
            ' matches nothing, whereas LDAP compares ordered values.
            Dim equals As Integer = item.IndexOf("="c)
            If equals <= 0 Then Throw New ArgumentException("The search filter is invalid.")
            Dim values As List(Of Object) = Nothing
            If Not entry.Attributes.TryGetValue(item.Substring(0, equals), values) OrElse values.Count = 0 Then Return False
            Dim pattern As String = item.Substring(equals + 1)
            If pattern = "*" Then Return True
            Dim parts As IEnumerable(Of String) = pattern.Split("*"c).Select(Function(part) Regex.Escape(Unescape(part)))
            Dim expression As New Regex("^" & String.Join(".*", parts) & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Return values.Any(Function(v) TypeOf v Is String AndAlso expression.IsMatch(CStr(v)))
        End Function

        Private Function Unescape(ByVal text As String) As String
            Return Regex.Replace(text, "\\([0-9A-Fa-f]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString())
        End Function

    End Module

End Namespace

Namespace System.DirectoryServices.ActiveDirectory

    ''' <summary>The domain of the directory file.</summary>
    Public Class Domain

        Public Shared Function GetCurrentDomain() As Domain
            ' Checks nothing in this stub, whereas the framework's call throws
            ' ActiveDirectoryObjectNotFoundException when the machine is not joined to a domain.
            Return New Domain
        End Function

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry("LDAP://" & DirectoryFile.DomainDnsName())
        End Function

    End Class

End Namespace
