' Builds random fictitious people from five word lists and returns one whose account name is not
' yet in the current Active Directory domain. The constructor must load the lists from CSV files
' under the application's Names folder before any person is drawn. Each draw picks one entry per
' list and wraps them in a csRandomPerson, whose given.surname account name is checked against the
' directory.
Imports System.IO
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Public Class csNames
    Dim mstrGivenNames As New List(Of String)
    Dim mstrSurNames As New List(Of String)
    Dim mstrPostCodes_Cities As New List(Of String)
    Dim mstrStreets As New List(Of String)
    Dim mstrCountries As New List(Of String)

    Public Sub New()
        _readFiles(Application.StartupPath & "\Names\Countries.csv", mstrCountries)
        _readFiles(Application.StartupPath & "\Names\GivenNames.csv", mstrGivenNames)
        _readFiles(Application.StartupPath & "\Names\PostCodes_Cities.csv", mstrPostCodes_Cities)
        _readFiles(Application.StartupPath & "\Names\Streets.csv", mstrStreets)
        _readFiles(Application.StartupPath & "\Names\SurNames.csv", mstrSurNames)
    End Sub

    ''' <summary>
    ''' Reads one value per line and skips empty lines and lines already in the list. The duplicate
    ''' test runs before trimming, and only one leading and one trailing space are removed, so "
    ''' Anna " is stored as " Anna".
    ''' </summary>
    Private Sub _readFiles(ByVal pstrFileName As String, ByRef List As List(Of String))
        Dim strLine As String = ""
        Using Datei As New StreamReader(pstrFileName)
            Do While Not Datei.EndOfStream
                strLine = Datei.ReadLine
                If strLine <> "" And Not List.Contains(strLine) Then
                    If strLine.StartsWith(" ") Then
                        strLine = Microsoft.VisualBasic.Right(strLine, Len(strLine) - 1)
                    End If
                    If strLine.EndsWith(" ") Then
                        strLine = Microsoft.VisualBasic.Left(strLine, Len(strLine) - 1)
                    End If
                    List.Add(strLine)
                End If
            Loop
        End Using
    End Sub

    Public Function _GetRandomPerson() As csRandomPerson
        Dim P As csRandomPerson = Nothing

        Try
            Dim Weiter As Boolean = True
            Dim I As Integer = 0

            ' Makes at most nine attempts. If every drawn account exists, or any step throws (an
            ' empty list makes index 0 fail), the method returns Nothing. R is Static, so one
            ' generator is shared by all calls.
            Do While Weiter And I < 9
                Static R As New Random
                Dim Land As String = mstrCountries(R.Next(0, mstrCountries.Count))
                Dim GName As String = mstrGivenNames(R.Next(0, mstrGivenNames.Count))
                Dim SName As String = mstrSurNames(R.Next(0, mstrSurNames.Count))
                Dim PostCodeCity As String = mstrPostCodes_Cities(R.Next(0, mstrPostCodes_Cities.Count))
                Dim Street As String = mstrStreets(R.Next(0, mstrStreets.Count))
                Dim Person As New csRandomPerson(SName, GName, Street, PostCodeCity, Land)
                I = I + 1
                Weiter = _Exists(Person)
                If Not Weiter Then
                    P = Person
                End If
            Loop
        Catch ex As Exception

        End Try
        Return P
    End Function

    Private Function _Exists(ByVal Person As csRandomPerson) As Boolean
        Dim bExists As Boolean = False
        Try
            Dim de As DirectoryEntry = Domain.GetCurrentDomain.GetDirectoryEntry()
            ' Escapes LDAP filter special characters as backslash hex codes so the name cannot
            ' alter the filter. The backslash is replaced first so the later escapes are not
            ' escaped again.
            Dim strAccount As String = Person.SamAccountName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(Chr(0), "\00")
            Dim Suche As New DirectorySearcher(de, "(SAMAccountName=" & strAccount & ")")
            ' FindOne returns Nothing when no account matches, so this member access throws and
            ' the catch reports False. Any other failure, such as an unreachable domain, also
            ' counts as not existing.
            de = Suche.FindOne().GetDirectoryEntry
            bExists = True
        Catch ex As Exception
            bExists = False
        End Try
        Return bExists
    End Function
End Class

Public Class csRandomPerson
    Private mSurName As String
    Private mGivenName As String
    Private mStreet As String
    Private mPCandCity As String
    Private mCountry As String

    Public Sub New(ByVal Surname As String, ByVal GivenName As String, ByVal Street As String, ByVal PostCodeAndCity As String, ByVal Country As String)
        ' Spaces are removed from every part except post code and city, so "von Berg" becomes
        ' "vonBerg" and the account name has no blanks.
        mSurName = Replace(Surname, " ", "")
        mGivenName = Replace(GivenName, " ", "")
        mStreet = Replace(Street, " ", "")
        mPCandCity = PostCodeAndCity
        mCountry = Replace(Country, " ", "")
    End Sub

    Public ReadOnly Property SurName() As String
        Get
            Return mSurName
        End Get
    End Property

    Public ReadOnly Property GivenName() As String
        Get
            Return mGivenName
        End Get
    End Property

    Public ReadOnly Property Street() As String
        Get
            Return mStreet
        End Get
    End Property

    Public ReadOnly Property PostCodeAndCity() As String
        Get
            Return mPCandCity
        End Get
    End Property

    Public ReadOnly Property Country() As String
        Get
            Return mCountry
        End Get
    End Property

    Public ReadOnly Property SamAccountName() As String
        Get
            ' Given name, a dot, then the surname, e.g. "Anna.vonBerg". This is the value _Exists
            ' searches for.
            Return mGivenName & "." & mSurName
        End Get
    End Property

    Public ReadOnly Property DisplayName
        Get
            Return SurName & ", " & GivenName & " (from " & Country & ")"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return mGivenName & " " & mSurName & ", " & mStreet & " " & mPCandCity & ", " & Country
    End Function
End Class
