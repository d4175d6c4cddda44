' Stand-in for the Redemption library (Exchange mailboxes and public folders through MAPI) and for
' the Exchange server behind it. The store is a folder (the setting NSTDT_STORE_FOLDER, else Store
' beside the program) with a folder per server; in it a folder per mailbox, made at the mailbox's
' first logon with its Calendar, and "Public Folders". A folder's name is its file name with %XX
' decoded ("EX:%2Fo=Org" is "EX:/o=Org"); an item is one XML file of its properties.
' Only the members that the program calls are here.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Public Enum RDOBusyStatus
    olFree = 0
    olTentative = 1
    olBusy = 2
    olOutOfOffice = 3
End Enum

Public Enum RDODefaultFolders
    olFolderCalendar = 9
End Enum

Public Enum rdoStoreKind
    skPrimaryExchangeMailbox
    skPublicFolders
End Enum

Public Class RDOSession

    Private ReadOnly mStores As New List(Of RDOStore)

    Private Shared ReadOnly Property StoreFolder As String
        Get
            Dim setting As String = Environment.GetEnvironmentVariable("NSTDT_STORE_FOLDER")
            If String.IsNullOrEmpty(setting) Then setting = Path.Combine(Path.GetDirectoryName(GetType(RDOSession).Assembly.Location), "Store")
            Return setting
        End Get
    End Property

    ''' <summary>What the session has open.</summary>
    Public ReadOnly Property Stores As List(Of RDOStore)
        Get
            Return mStores
        End Get
    End Property

    ''' <summary>Opens a mailbox on a server, making it at its first logon.</summary>
    Public Sub LogonExchangeMailbox(ByVal User As String, ByVal ServerName As String)
        Dim server As String = Path.Combine(StoreFolder, ServerName)
        If ServerName = "" OrElse Not Directory.Exists(server) Then Throw New COMException("The Exchange server " & ServerName & " is not available.")
        Dim mailbox As String = Path.Combine(server, Uri.EscapeDataString(User))
        Directory.CreateDirectory(Path.Combine(mailbox, "Calendar"))
        mStores.Add(New RDOStore(Me, rdoStoreKind.skPrimaryExchangeMailbox, mailbox))
    End Sub

    ''' <summary>The default profile: the running account's mailbox and its server's public folders.</summary>
    Public Sub Logon()
        For Each server As String In Directory.GetDirectories(StoreFolder)
            Dim mailbox As String = Path.Combine(server, Uri.EscapeDataString(Environment.UserName))
            If Directory.Exists(mailbox) Then
                mStores.Add(New RDOStore(Me, rdoStoreKind.skPrimaryExchangeMailbox, mailbox))
                mStores.Add(New RDOStore(Me, rdoStoreKind.skPublicFolders, Path.Combine(server, "Public Folders")))
                Return
            End If
        Next
        Throw New COMException("The default profile has no mailbox for " & Environment.UserName & ".")
    End Sub

    Public Sub Logoff()
        mStores.Clear()
    End Sub

    ''' <summary>The open mailbox's calendar, the one default folder that the program asks for.</summary>
    Public Function GetDefaultFolder(ByVal FolderType As RDODefaultFolders) As RDOFolder
        Dim mailbox As RDOStore = mStores.First(Function(s) s.StoreKind = rdoStoreKind.skPrimaryExchangeMailbox)
        Return New RDOFolder(Me, Path.Combine(mailbox.RootFolder.FolderPath, "Calendar"))
    End Function

End Class

Public Class RDOSessionClass
    Inherits RDOSession
End Class

Public Class RDOStore

    Private ReadOnly mSession As RDOSession
    Private ReadOnly mPath As String

    Friend Sub New(ByVal session As RDOSession, ByVal kind As rdoStoreKind, ByVal folderPath As String)
        mSession = session
        StoreKind = kind
        mPath = folderPath
    End Sub

    Public ReadOnly Property StoreKind As rdoStoreKind

    Public ReadOnly Property RootFolder As RDOFolder
        Get
            Return New RDOFolder(mSession, mPath)
        End Get
    End Property

End Class

Public Class RDOFolder

    Friend ReadOnly FolderPath As String

    Friend Sub New(ByVal session As RDOSession, ByVal folderPath As String)
        Me.Session = session
        Me.FolderPath = folderPath
    End Sub

    Public ReadOnly Property Session As RDOSession

    Public ReadOnly Property Name As String
        Get
            Return Uri.UnescapeDataString(Path.GetFileName(FolderPath))
        End Get
    End Property

    Public ReadOnly Property Folders As List(Of RDOFolder)
        Get
            Return Directory.GetDirectories(FolderPath).Select(Function(d) New RDOFolder(Session, d)).ToList()
        End Get
    End Property

    Public ReadOnly Property Items As RDOItems
        Get
            Return New RDOItems(Me)
        End Get
    End Property

End Class

Public Class RDOItems

    Private ReadOnly mFolder As RDOFolder

    Friend Sub New(ByVal folder As RDOFolder)
        mFolder = folder
    End Sub

    ''' <summary>A new item of the message class given; in a calendar an appointment by default, else a note.</summary>
    Public Function Add(Optional ByVal Type As Object = Nothing) As RDOMail
        If Type Is Nothing AndAlso mFolder.Name = "Calendar" Then Return New RDOAppointmentItem(mFolder)
        Return New RDOMail(mFolder, If(Type, "IPM.Note"))
    End Function

End Class

Public Class RDOMail

    Private ReadOnly mFolder As RDOFolder
    Private mFile As String
    Private ReadOnly mProperties As New Dictionary(Of String, Object)

    Friend Sub New(ByVal folder As RDOFolder, ByVal messageClass As String)
        mFolder = folder
        Fields("PidTagMessageClass") = messageClass
    End Sub

    Public Property Fields(ByVal Name As String) As Object
        Get
            Dim value As Object = Nothing
            mProperties.TryGetValue(Name, value)
            Return value
        End Get
        Set(ByVal value As Object)
            mProperties(Name) = value
        End Set
    End Property

    Public Property Subject As String
        Get
            Return Fields("PidTagSubject")
        End Get
        Set(ByVal value As String)
            Fields("PidTagSubject") = value
        End Set
    End Property

    Public Property Body As String
        Get
            Return Fields("PidTagBody")
        End Get
        Set(ByVal value As String)
            Fields("PidTagBody") = value
        End Set
    End Property

    ''' <summary>Type 3 (olRFC822): the file's headers, up to the first blank line, and its body.</summary>
    Public Sub Import(ByVal Path As String, ByVal Type As Integer)
        If Type <> 3 Then Throw New NotSupportedException("Only RFC 822 files can be imported.")
        Dim text As String = File.ReadAllText(Path).Replace(vbCrLf, vbLf)
        Dim split As Integer = text.IndexOf(vbLf & vbLf)
        Dim headers As String = If(split < 0, text, text.Substring(0, split))
        Fields("PidTagTransportMessageHeaders") = headers
        Body = If(split < 0, "", text.Substring(split + 2))
        For Each header As String In headers.Replace(vbLf & " ", " ").Replace(vbLf & vbTab, " ").Split(vbLf)
            If header.StartsWith("Subject:", StringComparison.OrdinalIgnoreCase) Then Subject = header.Substring(8).Trim()
        Next
    End Sub

    ''' <summary>Writes the item as one XML file of its properties in its folder.</summary>
    Public Sub Save()
        If mFile Is Nothing Then mFile = Path.Combine(mFolder.FolderPath, Guid.NewGuid().ToString("N") & ".xml")
        Dim item As New XElement("item", mProperties.Select(Function(p) New XElement("property", New XAttribute("name", p.Key),
            If(TypeOf p.Value Is Date, CDate(p.Value).ToString("s"), Convert.ToString(p.Value, Globalization.CultureInfo.InvariantCulture)))))
        ' Written under another name and renamed, so that a reader never gets a half-written item.
        item.Save(mFile & ".part")
        If File.Exists(mFile) Then File.Replace(mFile & ".part", mFile, Nothing) Else File.Move(mFile & ".part", mFile)
    End Sub

End Class

Public Class RDOAppointmentItem
    Inherits RDOMail

    Friend Sub New(ByVal folder As RDOFolder)
        MyBase.New(folder, "IPM.Appointment")
    End Sub

    Public Property SendAsICal As Boolean

    Public Property Start As Date
        Get
            Return Fields("PidLidAppointmentStartWhole")
        End Get
        Set(ByVal value As Date)
            Fields("PidLidAppointmentStartWhole") = value
        End Set
    End Property

    ''' <summary>In minutes.</summary>
    Public Property Duration As Integer
        Get
            Return Fields("PidLidAppointmentDuration")
        End Get
        Set(ByVal value As Integer)
            Fields("PidLidAppointmentDuration") = value
        End Set
    End Property

    Public Property BusyStatus As RDOBusyStatus
        Get
            Return Fields("PidLidBusyStatus")
        End Get
        Set(ByVal value As RDOBusyStatus)
            Fields("PidLidBusyStatus") = value
        End Set
    End Property

End Class
