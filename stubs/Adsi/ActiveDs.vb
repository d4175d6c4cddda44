' Stand-in for the ActiveDs interop library and ADSI's COM objects (ADSystemInfo,
' AccessControlEntry, GetObject on an ADsPath), working on the directory file of DirectoryFile.vb.
' Only the members that the program calls are here.
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.Text

Namespace ActiveDs

    Public Enum ADS_ACETYPE_ENUM
        ADS_ACETYPE_ACCESS_ALLOWED = 0
    End Enum

    Public Enum ADS_ACEFLAG_ENUM
        ADS_ACEFLAG_INHERIT_ACE = 2
    End Enum

    Public Enum ADS_GROUP_TYPE_ENUM
        ADS_GROUP_TYPE_UNIVERSAL_GROUP = 8
        ADS_GROUP_TYPE_SECURITY_ENABLED = &H80000000
    End Enum

    ''' <summary>Facts about the domain of the running machine.</summary>
    <ProgId("ADSystemInfo")>
    Public Class ADSystemInfo
        Public ReadOnly Property DomainDNSName As String
            Get
                Return DirectoryFile.DomainDnsName()
            End Get
        End Property
    End Class

    Public Interface IADs
        Property AccountDisabled As Boolean
        Sub SetPassword(ByVal NewPassword As String)
        Sub SetInfo()
    End Interface

    ''' <summary>A user bound through GetObject. AccountDisabled is bit 2 of userAccountControl.</summary>
    Friend Class DirectoryObject
        Implements IADs

        Private ReadOnly mEntry As DirectoryEntry

        Public Sub New(ByVal entry As DirectoryEntry)
            mEntry = entry
        End Sub

        Public Property AccountDisabled As Boolean Implements IADs.AccountDisabled
            Get
                Return (CInt(mEntry.Properties("userAccountControl").Value) And 2) <> 0
            End Get
            Set(ByVal value As Boolean)
                Dim flags As Integer = CInt(If(mEntry.Properties("userAccountControl").Value, 0))
                mEntry.Properties("userAccountControl").Value = CStr(If(value, flags Or 2, flags And Not 2))
            End Set
        End Property

        ''' <summary>Takes effect at once, as in ADSI.</summary>
        Public Sub SetPassword(ByVal NewPassword As String) Implements IADs.SetPassword
            mEntry.Properties("userPassword").Value = NewPassword
            mEntry.CommitChanges()
        End Sub

        Public Sub SetInfo() Implements IADs.SetInfo
            mEntry.CommitChanges()
        End Sub

    End Class

    Public Interface IADsSecurityDescriptor
        Property DiscretionaryAcl As Object
    End Interface

    ''' <summary>
    ''' A security descriptor with its DACL. Its binary form is UTF-8 text, one ACE a line:
    ''' AccessMask;AceType;AceFlags;Flags;ObjectType;InheritedObjectType;Trustee.
    ''' </summary>
    Public Class SecurityDescriptor
        Implements IADsSecurityDescriptor

        Public Property DiscretionaryAcl As Object = New AccessControlList Implements IADsSecurityDescriptor.DiscretionaryAcl

        Friend Shared Function FromBytes(ByVal data As Byte()) As SecurityDescriptor
            Dim descriptor As New SecurityDescriptor
            For Each line As String In Encoding.UTF8.GetString(data).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts As String() = line.Split({";"c}, 7)
                descriptor.DiscretionaryAcl.AddAce(New AccessControlEntry With {.AccessMask = CInt(parts(0)), .AceType = CInt(parts(1)), .AceFlags = CInt(parts(2)),
                    .Flags = CInt(parts(3)), .ObjectType = parts(4), .InheritedObjectType = parts(5), .Trustee = parts(6)})
            Next
            Return descriptor
        End Function

        Friend Function ToBytes() As Byte()
            Dim text As New StringBuilder
            For Each ace As AccessControlEntry In DirectCast(DiscretionaryAcl, AccessControlList).Aces
                text.Append(String.Join(";", ace.AccessMask, ace.AceType, ace.AceFlags, ace.Flags, ace.ObjectType, ace.InheritedObjectType, ace.Trustee)).Append(vbLf)
            Next
            Return Encoding.UTF8.GetBytes(text.ToString())
        End Function

    End Class

    Public Class AccessControlList
        Friend ReadOnly Aces As New List(Of AccessControlEntry)

        Public Sub AddAce(ByVal ace As Object)
            Aces.Add(ace)
        End Sub
    End Class

    <ProgId("AccessControlEntry")>
    Public Class AccessControlEntry
        Public Property AccessMask As Integer
        Public Property AceType As Integer
        Public Property AceFlags As Integer
        Public Property Flags As Integer
        Public Property Trustee As String
        Public Property ObjectType As String
        Public Property InheritedObjectType As String
    End Class

End Namespace

''' <summary>ADSI's binding of an ADsPath; the program's own GetObject call reaches this one.</summary>
Public Module AdsiBinding
    Public Function GetObject(ByVal PathName As String) As Object
        Return New ActiveDs.DirectoryObject(New DirectoryEntry(PathName))
    End Function
End Module
