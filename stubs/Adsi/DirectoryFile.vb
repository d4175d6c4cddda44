' Stand-in for the Windows domain controller that ADSI talks to: the directory is one LDIF text
' file, read on every bind and written on every commit. Binary values are kept in base64 ("::");
' a security descriptor is kept as the binary form of ActiveDs.SecurityDescriptor.
Imports System.IO
Imports System.Text

Namespace System.DirectoryServices

    ''' <summary>One directory object: its distinguished name and its attributes.</summary>
    Friend Class LdapEntry
        Public Dn As String
        Public ReadOnly Attributes As New Dictionary(Of String, List(Of Object))(StringComparer.OrdinalIgnoreCase)
    End Class

    Friend Module DirectoryFile

        ''' <summary>The setting NSTDT_DIRECTORY_FILE, else directory.ldif beside the program.</summary>
        Public ReadOnly Property FilePath As String
            Get
                Dim setting As String = Environment.GetEnvironmentVariable("NSTDT_DIRECTORY_FILE")
                If String.IsNullOrEmpty(setting) Then setting = Path.Combine(Path.GetDirectoryName(GetType(LdapEntry).Assembly.Location), "directory.ldif")
                Return setting
            End Get
        End Property

        Public Function Load() As List(Of LdapEntry)
            Dim entries As New List(Of LdapEntry)
            Dim current As LdapEntry = Nothing
            For Each line As String In File.ReadAllLines(FilePath)
                If line.Trim() = "" Then
                    current = Nothing
                ElseIf Not line.StartsWith("#") Then
                    Dim colon As Integer = line.IndexOf(":"c)
                    Dim name As String = line.Substring(0, colon)
                    Dim value As Object
                    If line.Substring(colon + 1).StartsWith(":") Then
                        value = Convert.FromBase64String(line.Substring(colon + 2).Trim())
                        If name.EndsWith("SecurityDescriptor", StringComparison.OrdinalIgnoreCase) Then value = ActiveDs.SecurityDescriptor.FromBytes(value)
                    Else
                        value = line.Substring(colon + 1).TrimStart()
                    End If
                    If current Is Nothing Then
                        current = New LdapEntry With {.Dn = CStr(value)}
                        entries.Add(current)
                    Else
                        If Not current.Attributes.ContainsKey(name) Then current.Attributes(name) = New List(Of Object)
                        current.Attributes(name).Add(value)
                    End If
                End If
            Next
            Return entries
        End Function

        Public Sub Save(ByVal entries As List(Of LdapEntry))
            Dim text As New StringBuilder
            For Each entry As LdapEntry In entries
                text.Append("dn: ").AppendLine(entry.Dn)
                For Each attribute As KeyValuePair(Of String, List(Of Object)) In entry.Attributes
                    For Each value As Object In attribute.Value
                        If TypeOf value Is ActiveDs.SecurityDescriptor Then value = DirectCast(value, ActiveDs.SecurityDescriptor).ToBytes()
                        If TypeOf value Is Byte() Then
                            text.Append(attribute.Key).Append(":: ").AppendLine(Convert.ToBase64String(value))
                        Else
                            text.Append(attribute.Key).Append(": ").AppendLine(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                        End If
                    Next
                Next
                text.AppendLine()
            Next
            ' Written beside the file and renamed over it, so that a reader gets the old or the new
            ' directory, never a part: Mono empties a file that is opened for writing while it is read.
            File.WriteAllText(FilePath & ".new", text.ToString())
            File.Replace(FilePath & ".new", FilePath, Nothing)
        End Sub

        Public Function Find(ByVal entries As List(Of LdapEntry), ByVal dn As String) As LdapEntry
            Return entries.FirstOrDefault(Function(e) String.Equals(e.Dn, dn, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>"CN=a,OU=b,DC=c" gives "OU=b,DC=c".</summary>
        Public Function ParentOf(ByVal dn As String) As String
            Return dn.Substring(dn.IndexOf(","c) + 1)
        End Function

        ''' <summary>The DNS name of the domain root, the first entry whose DN has only DC parts.</summary>
        Public Function DomainDnsName() As String
            Dim root As LdapEntry = Load().First(Function(e) e.Dn.Split(","c).All(Function(part) part.Trim().StartsWith("DC=", StringComparison.OrdinalIgnoreCase)))
            Return String.Join(".", root.Dn.Split(","c).Select(Function(part) part.Trim().Substring(3)))
        End Function

    End Module

End Namespace
