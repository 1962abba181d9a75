' Stand-in for the ACT! SDK's framework (Act.Framework): the records of a database, which is a SQL
' script run into an in-memory SQLite database, as the user who logs on may see them.
Imports System.IO
Imports Mono.Data.Sqlite
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities

Namespace Act.Framework

    Public Class ActFramework

        Public CurrentDatabase As String
        Public CurrentUser As User
        Public ReadOnly Lookups As New LookupManager
        Public ReadOnly Contacts As New ContactManager
        Public ReadOnly Companies As New CompanyManager
        Public ReadOnly Groups As New GroupManager
        Public ReadOnly Opportunities As New OpportunityManager
        Public SqlServer As SqlServer
        Private Db As SqliteConnection

        ''' <summary>
        ''' Runs the script into a new database named after the script's base name and starts the
        ''' SQL Server stand-in on it.
        ''' </summary>
        Public Sub OpenDatabase(ByVal Script As String, ByVal SqlPort As Integer)
            Db = New SqliteConnection("Data Source=:memory:;BinaryGUID=False")
            Db.Open()
            Using Cmd As New SqliteCommand(File.ReadAllText(Script), Db)
                Cmd.ExecuteNonQuery()
            End Using
            CurrentDatabase = Path.GetFileNameWithoutExtension(Script)
            SqlServer = New SqlServer(Db, SqlPort)
        End Sub

        ''' <summary>
        ''' Logs on as the named user, or as the first one when no name is given, and reads the
        ''' records. Contacts are read only where the contact's access list names one of the user's
        ''' accessors.
        ''' </summary>
        Public Sub LogOn(ByVal UserName As String)
            Dim Found = Query("SELECT USERID FROM TBL_USER WHERE NAME = @p0 OR @p0 IS NULL ORDER BY ROWID LIMIT 1", UserName)
            If Found.Count = 0 Then Throw New ArgumentException("No such user: " & UserName)
            CurrentUser = New User With {.ID = Found(0)(0)}
            Contacts.Load(Me, "SELECT CONTACTID, NAME, COMPANYID FROM TBL_CONTACT WHERE CONTACTID IN " &
                "(SELECT CONTACTID FROM TBL_CONTACT_ACL INNER JOIN TBL_USER_ACCESSOR_ENUM ON TBL_CONTACT_ACL.ACCESSORID = TBL_USER_ACCESSOR_ENUM.ACCESSORID " &
                "WHERE TBL_USER_ACCESSOR_ENUM.USERID = @p0) ORDER BY NAME", CurrentUser.ID)
            Companies.Load(Me, "SELECT COMPANYID, NAME FROM TBL_COMPANY ORDER BY NAME")
            Groups.Load(Me, "SELECT GROUPID, NAME FROM TBL_GROUP ORDER BY NAME")
            Opportunities.Load(Me, "SELECT OPPORTUNITYID, NAME FROM TBL_OPPORTUNITY ORDER BY NAME")
        End Sub

        ''' <summary>
        ''' The rows of a query whose parameters are @p0, @p1 ... in order. The database is shared
        ''' with the SQL Server stand-in's threads, so each query holds it.
        ''' </summary>
        Friend Function Query(ByVal Sql As String, ByVal ParamArray Args() As Object) As List(Of Object())
            Dim Rows As New List(Of Object())
            SyncLock Db
                Using Cmd As New SqliteCommand(Sql, Db)
                    For i = 0 To Args.Length - 1
                        Cmd.Parameters.AddWithValue("@p" & i, If(Args(i), DBNull.Value))
                    Next
                    Using R = Cmd.ExecuteReader()
                        While R.Read()
                            Dim Values(R.FieldCount - 1) As Object
                            R.GetValues(Values)
                            Rows.Add(Values)
                        End While
                    End Using
                End Using
            End SyncLock
            Return Rows
        End Function

        Friend Function IDs(ByVal Sql As String, ByVal ParamArray Args() As Object) As IEnumerable(Of Guid)
            Return Query(Sql, Args).Select(Function(Row) CType(Row(0), Guid))
        End Function

    End Class

    Public Class User
        Public ID As Guid
    End Class

    ''' <summary>
    ''' A record: its ID and name from the first two columns of its row.
    ''' </summary>
    Public MustInherit Class ActRecord

        Public ID As Guid
        Public Name As String
        Protected Fw As ActFramework

        Friend Overridable Sub Init(ByVal Fw As ActFramework, ByVal Row() As Object)
            Me.Fw = Fw
            ID = Row(0)
            Name = Row(1)
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function

        ''' <summary>
        ''' The number of parents above the record: 0 at the top of the hierarchy.
        ''' </summary>
        Protected Function Level(ByVal Table As String, ByVal Key As String) As Integer
            Return Fw.Query("WITH RECURSIVE P(ID) AS (SELECT PARENTID FROM " & Table & " WHERE " & Key & " = @p0 UNION ALL " &
                            "SELECT T.PARENTID FROM " & Table & " T INNER JOIN P ON T." & Key & " = P.ID) SELECT COUNT(ID) FROM P", ID)(0)(0)
        End Function

    End Class

    ''' <summary>
    ''' The records of one kind that the user may see, in name order.
    ''' </summary>
    Public Class RecordManager(Of T As {ActRecord, New}, L As {List(Of T), New})

        Private All As New L

        Friend Sub Load(ByVal Fw As ActFramework, ByVal Sql As String, ByVal ParamArray Args() As Object)
            All = New L
            For Each Row In Fw.Query(Sql, Args)
                Dim R As New T
                R.Init(Fw, Row)
                All.Add(R)
            Next
        End Sub

        Public Function GetAll() As L
            Return GetByID(All.Select(Function(R) R.ID))
        End Function

        ''' <summary>
        ''' The records with the given IDs, each once, in name order. IDs of records that the user
        ''' may not see are left out.
        ''' </summary>
        Public Function GetByID(ByVal IDs As IEnumerable(Of Guid)) As L
            Dim Wanted As New HashSet(Of Guid)(IDs)
            Dim Found As New L
            Found.AddRange(All.Where(Function(R) Wanted.Contains(R.ID)))
            Return Found
        End Function

    End Class

    ''' <summary>
    ''' A lookup: the IDs of the records it found.
    ''' </summary>
    Public Class Lookup

        Public ReadOnly IDs As List(Of Guid)

        Friend Sub New(ByVal Records As IEnumerable(Of ActRecord))
            IDs = Records.Select(Function(R) R.ID).ToList
        End Sub

    End Class

    Public Class LookupManager

        Public Function LookupContacts(ByVal Contacts As ContactList) As Lookup
            Return New Lookup(Contacts)
        End Function

        Public Function LookupCompanies(ByVal Companies As CompanyList) As Lookup
            Return New Lookup(Companies)
        End Function

        Public Function LookupGroups(ByVal Groups As GroupList) As Lookup
            Return New Lookup(Groups)
        End Function

        Public Function LookupOpportunities(ByVal Opportunities As OpportunityList) As Lookup
            Return New Lookup(Opportunities)
        End Function

    End Class

End Namespace

Namespace Act.Framework.Contacts

    Public Class Contact
        Inherits ActRecord

        ''' <summary>
        ''' Guid.Empty for a contact without a company.
        ''' </summary>
        Public CompanyID As Guid

        Friend Overrides Sub Init(ByVal Fw As ActFramework, ByVal Row() As Object)
            MyBase.Init(Fw, Row)
            If TypeOf Row(2) Is Guid Then CompanyID = Row(2)
        End Sub

    End Class

    Public Class ContactList
        Inherits List(Of Contact)
    End Class

    Public Class ContactManager
        Inherits RecordManager(Of Contact, ContactList)
    End Class

End Namespace

Namespace Act.Framework.Companies

    Public Class Company
        Inherits ActRecord

        Public ReadOnly Property HierarchyLevel As Integer
            Get
                Return Level("TBL_COMPANY", "COMPANYID")
            End Get
        End Property

        ''' <summary>
        ''' The linked contacts and the contacts added to the company as members.
        ''' </summary>
        Public Function GetContacts(ByVal SortCriteria As Object) As ContactList
            Return Fw.Contacts.GetByID(Fw.IDs("SELECT CONTACTID FROM TBL_CONTACT WHERE COMPANYID = @p0 UNION SELECT CONTACTID FROM TBL_COMPANY_CONTACT WHERE COMPANYID = @p0", ID))
        End Function

        Public Function GetLinkedContacts(ByVal SortCriteria As Object) As ContactList
            Return Fw.Contacts.GetByID(Fw.IDs("SELECT CONTACTID FROM TBL_CONTACT WHERE COMPANYID = @p0", ID))
        End Function

    End Class

    Public Class CompanyList
        Inherits List(Of Company)
    End Class

    Public Class CompanyManager
        Inherits RecordManager(Of Company, CompanyList)
    End Class

End Namespace

Namespace Act.Framework.Groups

    Public Class Group
        Inherits ActRecord

        Public ReadOnly Property HierarchyLevel As Integer
            Get
                Return Level("TBL_GROUP", "GROUPID")
            End Get
        End Property

        ''' <summary>
        ''' The static members and the members that the group's query finds.
        ''' </summary>
        Public Function GetContacts(ByVal SortCriteria As Object) As ContactList
            Return Fw.Contacts.GetByID(Fw.IDs("SELECT CONTACTID FROM TBL_GROUP_CONTACT WHERE GROUPID = @p0 UNION SELECT CONTACTID FROM TBL_GROUP_DYNAMIC_CONTACT WHERE GROUPID = @p0", ID))
        End Function

        Public Function GetStaticContacts(ByVal SortCriteria As Object) As ContactList
            Return Fw.Contacts.GetByID(Fw.IDs("SELECT CONTACTID FROM TBL_GROUP_CONTACT WHERE GROUPID = @p0", ID))
        End Function

    End Class

    Public Class GroupList
        Inherits List(Of Group)
    End Class

    Public Class GroupManager
        Inherits RecordManager(Of Group, GroupList)
    End Class

End Namespace

Namespace Act.Framework.Opportunities

    Public Class Opportunity
        Inherits ActRecord

        Public Function GetContacts(ByVal SortCriteria As Object) As ContactList
            Return Fw.Contacts.GetByID(Fw.IDs("SELECT CONTACTID FROM TBL_CONTACT_OPPORTUNITY WHERE OPPORTUNITYID = @p0", ID))
        End Function

        Public Function GetGroups(ByVal SortCriteria As Object) As GroupList
            Return Fw.Groups.GetByID(Fw.IDs("SELECT GROUPID FROM TBL_GROUP_OPPORTUNITY WHERE OPPORTUNITYID = @p0", ID))
        End Function

        Public Function GetCompanies(ByVal SortCriteria As Object) As CompanyList
            Return Fw.Companies.GetByID(Fw.IDs("SELECT COMPANYID FROM TBL_COMPANY_OPPORTUNITY WHERE OPPORTUNITYID = @p0", ID))
        End Function

    End Class

    Public Class OpportunityList
        Inherits List(Of Opportunity)
    End Class

    Public Class OpportunityManager
        Inherits RecordManager(Of Opportunity, OpportunityList)
    End Class

End Namespace
