' Stand-in for the CRM host's SDK: the framework, its record managers and records, all kept in
' memory. Update saves a copy of a record into the store; lookups hand out fresh copies.
Imports System.ComponentModel
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities
Imports Act.Framework.Users
Imports Act.Shared.Collections

Namespace Act.Shared.Collections
    ''' <summary>
    ''' A list of records, in the order given.
    ''' </summary>
    Public Class DataList
        Implements IEnumerable
        Protected ReadOnly Items As New List(Of Object)
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator
        End Function
    End Class

    Public Class DataList(Of T)
        Inherits DataList
        Public Sub New()
        End Sub
        Public Sub New(ByVal Records As IEnumerable(Of T))
            For Each objRecord As T In Records
                Items.Add(objRecord)
            Next
        End Sub
        Default Public ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                Return CType(Items(Index), T)
            End Get
        End Property
        Friend Function ToList() As List(Of T)
            Return Items.Cast(Of T).ToList
        End Function
    End Class

    Public Class SortCriteria
        Public ReadOnly Property Field As PropertyDescriptor
        Public ReadOnly Property Direction As ListSortDirection
        Public Sub New(ByVal Field As PropertyDescriptor, ByVal Direction As ListSortDirection)
            Me.Field = Field
            Me.Direction = Direction
        End Sub

        ''' <summary>
        ''' Records ordered by each criterion in turn; blanks first, text ignoring case.
        ''' </summary>
        Friend Shared Function Sort(Of T)(ByVal Records As IEnumerable(Of T), ByVal Criteria() As SortCriteria) As List(Of T)
            Dim colSorted As List(Of T) = Records.ToList
            If Criteria Is Nothing OrElse Criteria.Length = 0 Then Return colSorted
            colSorted.Sort(Function(a, b)
                               For Each objSort As SortCriteria In Criteria
                                   If objSort Is Nothing Then Continue For
                                   Dim intResult As Integer = CompareValues(objSort.Field.GetValue(a), objSort.Field.GetValue(b))
                                   If objSort.Direction = ListSortDirection.Descending Then intResult = -intResult
                                   If intResult <> 0 Then Return intResult
                               Next
                               Return 0
                           End Function)
            Return colSorted
        End Function

        Friend Shared Function CompareValues(ByVal A As Object, ByVal B As Object) As Integer
            Dim boolBlankA As Boolean = A Is Nothing OrElse A.ToString = ""
            Dim boolBlankB As Boolean = B Is Nothing OrElse B.ToString = ""
            If boolBlankA OrElse boolBlankB Then Return If(boolBlankA, 0, 1) - If(boolBlankB, 0, 1)
            If TypeOf A Is String OrElse TypeOf B Is String Then Return String.Compare(A.ToString, B.ToString, StringComparison.OrdinalIgnoreCase)
            Return CType(A, IComparable).CompareTo(Convert.ChangeType(B, A.GetType))
        End Function
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    ''' <summary>
    ''' A record: its ID and its values by column name. Update saves a copy into the host's store.
    ''' </summary>
    Public MustInherit Class MutableEntity
        Friend Store As Dictionary(Of Guid, MutableEntity)
        Friend Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Property ID As Guid = Guid.NewGuid

        Friend Function GetColumn(ByVal Column As String) As Object
            Dim objValue As Object = Nothing
            Values.TryGetValue(Column, objValue)
            Return objValue
        End Function

        Friend Sub SetColumn(ByVal Column As String, ByVal Value As Object)
            Values(Column) = Value
        End Sub

        ''' <summary>
        ''' A field's value by its display name or column name, as a person fills a record in.
        ''' </summary>
        Default Public Property Item(ByVal FieldName As String) As Object
            Get
                Return Framework.Schema.FieldNamed(Me.GetType, FieldName).GetValue(Me)
            End Get
            Set(ByVal value As Object)
                Framework.Schema.FieldNamed(Me.GetType, FieldName).SetValue(Me, value)
            End Set
        End Property

        Public Overridable Sub Update()
            If Not Store.ContainsKey(ID) Then Values("CREATEDATE") = Now
            Values("EDITDATE") = Now
            Store(ID) = Copy()
        End Sub

        Friend Overridable Function Copy() As MutableEntity
            Dim objCopy As MutableEntity = CType(MemberwiseClone(), MutableEntity)
            objCopy.Values = New Dictionary(Of String, Object)(Values, StringComparer.OrdinalIgnoreCase)
            Return objCopy
        End Function

        Public Property ManageUserID As Guid

        Public Sub SetRecordManager(ByVal User As User)
            ManageUserID = User.ID
        End Sub
    End Class

    ''' <summary>
    ''' The records of one kind, by ID.
    ''' </summary>
    Public MustInherit Class EntityManager(Of T As MutableEntity)
        Friend ReadOnly Store As New Dictionary(Of Guid, MutableEntity)
        Friend ReadOnly Framework As ActFramework

        Friend Sub New(ByVal Framework As ActFramework)
            Me.Framework = Framework
        End Sub

        Friend Function NewEntity(ByVal Entity As T) As T
            Entity.Store = Store
            Return Entity
        End Function

        ''' <summary>
        ''' Fresh copies of every saved record, in the order they were first saved.
        ''' </summary>
        Friend Function All() As List(Of T)
            Return Store.Values.Select(Function(e) CType(e.Copy(), T)).ToList
        End Function

        Friend Function ByIDs(ByVal IDs As IEnumerable(Of Guid)) As List(Of T)
            Return IDs.Where(Function(id) Store.ContainsKey(id)).Select(Function(id) CType(Store(id).Copy(), T)).ToList
        End Function
    End Class
End Namespace

Namespace Act.Framework.Users
    Public Class User
        Public Property ID As Guid = Guid.NewGuid
        Public Property DisplayName As String
        Public Property UserLogOn As String
        ''' <summary>
        ''' The ID of the user's own contact record.
        ''' </summary>
        Public Property MyRecord As Guid
    End Class

    Public Class UserManager
        Private ReadOnly Framework As ActFramework
        Private ReadOnly colUsers As New List(Of User)
        Friend Sub New(ByVal Framework As ActFramework)
            Me.Framework = Framework
        End Sub

        Public ReadOnly Property Users As User()
            Get
                Return colUsers.ToArray
            End Get
        End Property

        ''' <summary>
        ''' The user whose logon or display name is Name, ignoring case.
        ''' </summary>
        Public Function GetUser(ByVal Name As String) As User
            Dim objUser As User = colUsers.FirstOrDefault(Function(u) String.Equals(u.UserLogOn, Name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(u.DisplayName, Name, StringComparison.OrdinalIgnoreCase))
            If objUser Is Nothing Then Throw New ArgumentException("There is no user named " & Name & ".")
            Return objUser
        End Function

        ''' <summary>
        ''' Adds a user of the database, with a contact record of its own.
        ''' </summary>
        Public Function AddUser(ByVal DisplayName As String, ByVal LogOn As String) As User
            Dim objContact As Contact = Framework.Contacts.CreateContact()
            objContact.FullName = DisplayName
            objContact.Update()
            Dim objUser As New User With {.DisplayName = DisplayName, .UserLogOn = LogOn, .MyRecord = objContact.ID}
            colUsers.Add(objUser)
            Return objUser
        End Function
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Public Class Contact
        Inherits MutableEntities.MutableEntity
        Public Property FullName As String
            Get
                Return CStr(GetColumn("FULLNAME"))
            End Get
            Set(ByVal value As String)
                SetColumn("FULLNAME", value)
            End Set
        End Property
    End Class

    Public Class ContactList
        Inherits DataList(Of Contact)
        Public Sub New(ByVal Records As IEnumerable(Of Contact))
            MyBase.New(Records)
        End Sub
    End Class

    Public Class ContactManager
        Inherits MutableEntities.EntityManager(Of Contact)
        Friend Sub New(ByVal Framework As ActFramework)
            MyBase.New(Framework)
        End Sub
        Public Function CreateContact() As Contact
            Return NewEntity(New Contact)
        End Function
        Public Function GetContacts(Optional ByVal Sort() As SortCriteria = Nothing) As ContactList
            Return New ContactList(SortCriteria.Sort(All(), Sort))
        End Function
        ''' <summary>
        ''' The saved contacts with these IDs, in the order of the IDs.
        ''' </summary>
        Public Function GetContactsByID(ByVal Sort() As SortCriteria, ByVal IDs() As Guid) As ContactList
            Return New ContactList(SortCriteria.Sort(ByIDs(IDs), Sort))
        End Function
        Public Function GetContactFieldDescriptors() As ContactFieldDescriptor()
            Return Schema.ContactFields
        End Function
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class Company
        Inherits MutableEntities.MutableEntity
        Public Property Name As String
            Get
                Return CStr(GetColumn("NAME"))
            End Get
            Set(ByVal value As String)
                SetColumn("NAME", value)
            End Set
        End Property

        ''' <summary>
        ''' Links the contact to this company at once, as the host does.
        ''' </summary>
        Public Sub LinkContact(ByVal Contact As Contact)
            Framework.Links.Add(Tuple.Create(ID, Contact.ID))
        End Sub

        Friend Framework As ActFramework

        Public Function GetContacts(ByVal Sort() As SortCriteria) As ContactList
            Return Framework.Contacts.GetContactsByID(Sort, Framework.Links.Where(Function(l) l.Item1 = ID).Select(Function(l) l.Item2).ToArray)
        End Function
    End Class

    Public Class CompanyList
        Inherits DataList(Of Company)
        Public Sub New(ByVal Records As IEnumerable(Of Company))
            MyBase.New(Records)
        End Sub
    End Class

    Public Class CompanyManager
        Inherits MutableEntities.EntityManager(Of Company)
        Friend Sub New(ByVal Framework As ActFramework)
            MyBase.New(Framework)
        End Sub
        Public Function CreateCompany() As Company
            Return NewEntity(New Company With {.Framework = Framework})
        End Function
        Public Function GetCompanies(Optional ByVal Sort() As SortCriteria = Nothing) As CompanyList
            Return New CompanyList(SortCriteria.Sort(All(), Sort))
        End Function
    End Class
End Namespace

Namespace Act.Framework.Groups
    Public Class Group
        Inherits MutableEntities.MutableEntity
    End Class

    Public Class GroupList
        Inherits DataList(Of Group)
        Public Sub New(ByVal Records As IEnumerable(Of Group))
            MyBase.New(Records)
        End Sub
    End Class

    Public Class GroupManager
        Inherits MutableEntities.EntityManager(Of Group)
        Friend Sub New(ByVal Framework As ActFramework)
            MyBase.New(Framework)
        End Sub
        Public Function CreateGroup() As Group
            Return NewEntity(New Group)
        End Function
        Public Function GetGroups(Optional ByVal Sort() As SortCriteria = Nothing) As GroupList
            Return New GroupList(SortCriteria.Sort(All(), Sort))
        End Function
        Public Function GetGroupAsGroupList(ByVal Group As Group) As GroupList
            Return New GroupList({Group})
        End Function
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Public Enum OpportunityStatus
        Open = 0
        Won = 1
        Lost = 2
        Inactive = 3
    End Enum

    Public Class Stage
        Public Property Name As String
    End Class

    Public Class Process
        Public Property Name As String
        Public Property Stages As Stage()
    End Class

    Public Class StageManager
        ''' <summary>
        ''' Only one fixed process with four stages is offered here, whatever the database holds,
        ''' while the host's stage manager gives the sales processes set up in the database.
        ''' </summary>
        Public ReadOnly Property ActiveProcesses As Process() = {
            New Process With {.Name = "Standard Sales Process", .Stages = {New Stage With {.Name = "Initial Communication"}, New Stage With {.Name = "Needs Assessment"}, New Stage With {.Name = "Presentation"}, New Stage With {.Name = "Closing"}}}}
    End Class

    Public Class Product
        Public Property Name As String
        Public Property Price As Decimal
        Public Property Cost As Decimal
        Public Property ItemNumber As String
    End Class

    ''' <summary>
    ''' A product on an opportunity, with its quantity.
    ''' </summary>
    Public Class OpportunityProduct
        Public Property Name As String
        Public Property Price As Decimal
        Public Property Cost As Decimal
        Public Property ItemNumber As String
        Public Property Quantity As Double
    End Class

    Public Class Opportunity
        Inherits MutableEntities.MutableEntity
        Friend Products As New List(Of OpportunityProduct)
        Friend ContactIDs As New List(Of Guid)
        Friend Framework As ActFramework

        Public Property Name As String
            Get
                Return CStr(GetColumn("NAME"))
            End Get
            Set(ByVal value As String)
                SetColumn("NAME", value)
            End Set
        End Property
        Public Property Status As OpportunityStatus
            Get
                Return CType(If(GetColumn("STATUSNUM"), 0), OpportunityStatus)
            End Get
            Set(ByVal value As OpportunityStatus)
                SetColumn("STATUSNUM", CInt(value))
            End Set
        End Property
        Private objStage As Stage
        Public Property Stage As Stage
            Get
                Return objStage
            End Get
            Set(ByVal value As Stage)
                objStage = value
                SetColumn("STAGE", value.Name)
            End Set
        End Property
        Public Property EstimatedCloseDate As Date
            Get
                Return CDate(If(GetColumn("ESTIMATEDCLOSEDATE"), Date.MinValue))
            End Get
            Set(ByVal value As Date)
                SetColumn("ESTIMATEDCLOSEDATE", value)
            End Set
        End Property
        Public Property OpenDate As Date
            Get
                Return CDate(If(GetColumn("OPENDATE"), Date.MinValue))
            End Get
            Set(ByVal value As Date)
                SetColumn("OPENDATE", value)
            End Set
        End Property
        Public Property Amount As Decimal
            Get
                Return CDec(If(GetColumn("TOTAL"), 0D))
            End Get
            Set(ByVal value As Decimal)
                SetColumn("TOTAL", value)
            End Set
        End Property
        Public Property IsPrivate As Boolean
            Get
                Return CBool(If(GetColumn("ISPRIVATE"), False))
            End Get
            Set(ByVal value As Boolean)
                SetColumn("ISPRIVATE", value)
            End Set
        End Property

        Friend Overrides Function Copy() As MutableEntities.MutableEntity
            Dim objCopy As Opportunity = CType(MyBase.Copy(), Opportunity)
            objCopy.Products = New List(Of OpportunityProduct)(Products)
            objCopy.ContactIDs = New List(Of Guid)(ContactIDs)
            Return objCopy
        End Function

        Public Sub AddProduct(ByVal Product As Product, ByVal Quantity As Double)
            Products.Add(New OpportunityProduct With {.Name = Product.Name, .Price = Product.Price, .Cost = Product.Cost, .ItemNumber = Product.ItemNumber, .Quantity = Quantity})
            Update()
        End Sub

        ''' <summary>
        ''' The Removed argument is ignored in this stub: the products list is simply replaced by
        ''' Products. The host, by contrast, uses Removed to delete those products from the
        ''' opportunity.
        ''' </summary>
        Public Sub UpdateProducts(ByVal Products() As Object, ByVal Removed() As Object)
            Me.Products = Products.Cast(Of OpportunityProduct).ToList
            Update()
        End Sub

        Public Sub SetManager(ByVal User As User, ByVal Features As Features)
            SetRecordManager(User)
        End Sub

        Public Sub SetContacts(ByVal Contacts As ContactList)
            ContactIDs = Contacts.ToList.Select(Function(c) c.ID).ToList
        End Sub

        Public Function GetProducts() As OpportunityProduct()
            Return Products.ToArray
        End Function

        Public Function GetContacts(ByVal Sort() As SortCriteria) As ContactList
            Return Framework.Contacts.GetContactsByID(Sort, ContactIDs.ToArray)
        End Function
    End Class

    Public Class OpportunityList
        Inherits DataList(Of Opportunity)
        Public Sub New(ByVal Records As IEnumerable(Of Opportunity))
            MyBase.New(Records)
        End Sub
    End Class

    Public Class OpportunityManager
        Inherits MutableEntities.EntityManager(Of Opportunity)
        Friend Sub New(ByVal Framework As ActFramework)
            MyBase.New(Framework)
        End Sub
        Public Function CreateOpportunity() As Opportunity
            Return NewEntity(New Opportunity With {.Framework = Framework})
        End Function
        Public Function GetOpportunities(ByVal Sort() As SortCriteria) As OpportunityList
            Return New OpportunityList(SortCriteria.Sort(All(), Sort))
        End Function
        Public Function GetOpportunityAsOpportunityList(ByVal Opportunity As Opportunity) As OpportunityList
            Return New OpportunityList({Opportunity})
        End Function
    End Class
End Namespace

Namespace Act.Framework
    ''' <summary>
    ''' What the database is licensed for; passed on as the host asks.
    ''' </summary>
    Public Class Features
    End Class

    Public Class CustomEntityManager
        Public Function GetSubEntityManager(Of T As New)(ByVal Name As String) As SubEntityManager(Of T)
            Return New SubEntityManager(Of T)
        End Function
    End Class

    Public Class SubEntityManager(Of T As New)
        Public Function CreateCustomEntity() As T
            Return New T
        End Function
    End Class

    Public Class FieldManager
        Public Function GetFields(ByVal Type As RecordType, ByVal Access As Database.FieldDescriptorAccess) As Database.FieldDescriptorCollection
            Dim colFields As New Database.FieldDescriptorCollection
            Select Case Type
                Case RecordType.Contact : colFields.AddRange(Schema.ContactFields)
                Case RecordType.Company : colFields.AddRange(Schema.CompanyFields)
                Case RecordType.ContactGroup : colFields.AddRange(Schema.GroupFields)
                Case RecordType.Opportunity : colFields.AddRange(Schema.OpportunityFields)
            End Select
            Return colFields
        End Function
    End Class

    ''' <summary>
    ''' The host's connection to one database, with a record manager for each kind of record.
    ''' </summary>
    Public Class ActFramework
        Friend ReadOnly Links As New HashSet(Of Tuple(Of Guid, Guid))
        Public ReadOnly Property Contacts As ContactManager
        Public ReadOnly Property Companies As CompanyManager
        Public ReadOnly Property Groups As GroupManager
        Public ReadOnly Property Opportunities As OpportunityManager
        Public ReadOnly Property Activities As Activities.ActivityManager
        Public ReadOnly Property Histories As Histories.HistoryManager
        Public ReadOnly Property Notes As Notes.NoteManager
        Public ReadOnly Property Users As UserManager
        Public ReadOnly Property CurrentUser As User
        Public ReadOnly Property CalendarDelegates As CalendarDelegates.CalendarDelegateManager
        Public ReadOnly Property SupplementalFileManager As New SupplementalFiles.SupplementalFileManager
        Public ReadOnly Property Lookups As Lookups.LookupManager
        Public ReadOnly Property Fields As New FieldManager
        Public ReadOnly Property SchemaMetaData As New MetaData.SchemaMetaData
        Public ReadOnly Property Features As New Features
        Public ReadOnly Property StageManager As New StageManager
        Public ReadOnly Property CustomEntities As New CustomEntityManager

        ''' <summary>
        ''' Opens an empty database as the user of that name.
        ''' </summary>
        Public Sub New(ByVal CurrentUserName As String, ByVal CurrentUserLogOn As String)
            Contacts = New ContactManager(Me)
            Companies = New CompanyManager(Me)
            Groups = New GroupManager(Me)
            Opportunities = New OpportunityManager(Me)
            Activities = New Activities.ActivityManager(Me)
            Histories = New Histories.HistoryManager(Me)
            Notes = New Notes.NoteManager(Me)
            Users = New UserManager(Me)
            CalendarDelegates = New CalendarDelegates.CalendarDelegateManager(Me)
            Lookups = New Lookups.LookupManager(Me)
            CurrentUser = Users.AddUser(CurrentUserName, CurrentUserLogOn)
        End Sub
    End Class
End Namespace
