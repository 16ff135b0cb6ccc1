' Stand-in for the CRM host's SDK: activities, histories, notes, attachments and calendar
' delegates, kept in memory and linked to the records they were given.
Imports System.ComponentModel
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities
Imports Act.Shared.Collections

Namespace Act.Framework.SupplementalFiles
    Public Enum AttachmentMate
        Undefined = 0
        File = 1
        FilePath = 2
        LinkedFile = 3
    End Enum

    Public Class Attachment
        Public Property FilePath As String
        Public Property DisplayName As String
        Public Property FileSize As Long
    End Class

    Public Class SupplementalFileManager
        ''' <summary>
        ''' An attachment of the file at Path; its size is read when the file is there.
        ''' </summary>
        Public Function CreateAttachment(ByVal Mate As AttachmentMate, ByVal Path As String, ByVal DisplayName As String, Optional ByVal Copy As Boolean = False) As Attachment
            Dim lngSize As Long = If(IO.File.Exists(Path), New IO.FileInfo(Path).Length, 0)
            Return New Attachment With {.FilePath = Path, .DisplayName = DisplayName, .FileSize = lngSize}
        End Function
    End Class
End Namespace

Namespace Act.Framework.CalendarDelegates
    Public Class CalendarDelegateGrantor
        Public Property UserId As Guid
        Public Property ContactId As Guid
    End Class

    ''' <summary>
    ''' Each user grants access to his or her own calendar.
    ''' </summary>
    Public Class CalendarDelegateManager
        Private ReadOnly Framework As ActFramework
        Friend Sub New(ByVal Framework As ActFramework)
            Me.Framework = Framework
        End Sub
        ''' <summary>
        ''' The calendar of the user with this user ID or contact ID; Nothing when there is none.
        ''' </summary>
        Public Function GetCalendarDelegateGrantorByAccessorId(ByVal ID As Guid) As CalendarDelegateGrantor
            Dim objUser As Users.User = Framework.Users.Users.FirstOrDefault(Function(u) u.ID = ID OrElse u.MyRecord = ID)
            If objUser Is Nothing Then Return Nothing
            Return New CalendarDelegateGrantor With {.UserId = objUser.ID, .ContactId = objUser.MyRecord}
        End Function
    End Class
End Namespace

Namespace Act.Framework
    ''' <summary>
    ''' What a history, note or activity is linked to.
    ''' </summary>
    Public MustInherit Class LinkedRecord
        Inherits MutableEntities.MutableEntity
        Friend Framework As ActFramework
        Friend Linked As New Dictionary(Of String, List(Of Guid))

        Friend Function IDsOf(ByVal Kind As String) As List(Of Guid)
            If Not Linked.ContainsKey(Kind) Then Linked(Kind) = New List(Of Guid)
            Return Linked(Kind)
        End Function

        Friend Sub SetIDs(ByVal Kind As String, ByVal List As DataList)
            Linked(Kind) = If(List Is Nothing, New List(Of Guid), List.Cast(Of MutableEntities.MutableEntity).Select(Function(e) e.ID).ToList)
        End Sub

        Public Function IsLinkedTo(ByVal Record As MutableEntities.MutableEntity) As Boolean
            Return Linked.Values.Any(Function(l) l.Contains(Record.ID))
        End Function

        Friend Overrides Function Copy() As MutableEntities.MutableEntity
            Dim objCopy As LinkedRecord = CType(MyBase.Copy(), LinkedRecord)
            objCopy.Linked = Linked.ToDictionary(Function(k) k.Key, Function(k) New List(Of Guid)(k.Value))
            Return objCopy
        End Function

        Public Property ContactList As ContactList
            Get
                Return Framework.Contacts.GetContactsByID(Nothing, IDsOf("Contacts").ToArray)
            End Get
            Set(ByVal value As ContactList)
                SetIDs("Contacts", value)
            End Set
        End Property
        Public Property CompanyList As CompanyList
            Get
                Return New CompanyList(Framework.Companies.ByIDs(IDsOf("Companies")))
            End Get
            Set(ByVal value As CompanyList)
                SetIDs("Companies", value)
            End Set
        End Property
        Public Property GroupList As GroupList
            Get
                Return New GroupList(Framework.Groups.ByIDs(IDsOf("Groups")))
            End Get
            Set(ByVal value As GroupList)
                SetIDs("Groups", value)
            End Set
        End Property
        Public Property OpportunityList As OpportunityList
            Get
                Return New OpportunityList(Framework.Opportunities.ByIDs(IDsOf("Opportunities")))
            End Get
            Set(ByVal value As OpportunityList)
                SetIDs("Opportunities", value)
            End Set
        End Property

        Public Property IsPrivate As Boolean
        Public Property Details As String
        Public Property Attachment As SupplementalFiles.Attachment
    End Class

    Public Class LinkedRecordManager(Of T As LinkedRecord)
        Inherits MutableEntities.EntityManager(Of T)
        Friend Sub New(ByVal Framework As ActFramework)
            MyBase.New(Framework)
        End Sub
        Friend Function Create(ByVal Record As T, ByVal Contacts As ContactList) As T
            Record.Framework = Framework
            Record.ContactList = Contacts
            Record.ManageUserID = Framework.CurrentUser.ID
            Return NewEntity(Record)
        End Function
    End Class
End Namespace

Namespace Act.Framework.Notes
    Public Enum SystemNoteType
        Note = 0
        File = 1
    End Enum

    Public Class NoteType
        Public ReadOnly Property Type As SystemNoteType
        Public Sub New(ByVal Type As SystemNoteType)
            Me.Type = Type
        End Sub
    End Class

    Public Class Note
        Inherits LinkedRecord
        Public Property NoteType As NoteType
        Public Property NoteText As String
        Public Property DisplayDate As Date
    End Class

    Public Class NoteManager
        Inherits LinkedRecordManager(Of Note)
        Friend Sub New(ByVal Framework As ActFramework)
            MyBase.New(Framework)
        End Sub
        Public Function CreateNote(ByVal Type As NoteType, ByVal Text As String, ByVal DisplayDate As Date, ByVal IsPrivate As Boolean, ByVal Contacts As ContactList, Optional ByVal Attachment As SupplementalFiles.Attachment = Nothing) As Note
            Return Create(New Note With {.NoteType = Type, .NoteText = Text, .DisplayDate = DisplayDate, .IsPrivate = IsPrivate, .Attachment = Attachment}, Contacts)
        End Function
        Public Function GetNotes() As Note()
            Return All().ToArray
        End Function
    End Class
End Namespace

Namespace Act.Framework.Histories
    Public Class HistoryType
        Public Property Name As String
    End Class

    Public Enum HistoryField
        StartTime
    End Enum

    Public Class HistoryFieldDescriptor
        Public ReadOnly Property Field As HistoryField
        Public Sub New(ByVal Field As HistoryField)
            Me.Field = Field
        End Sub
    End Class

    ''' <summary>
    ''' This stub discards Field and Direction, so sorting criteria built with it have no effect,
    ''' unlike the SDK, whose criteria carry the field and direction to the query.
    ''' </summary>
    Public Class HistorySortCriteria
        Public Sub New(ByVal Field As HistoryFieldDescriptor, ByVal Direction As ListSortDirection)
        End Sub
    End Class

    Public Class History
        Inherits LinkedRecord
        Public Property HistoryType As HistoryType
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property Regarding As String
    End Class

    Public Class HistoryList
        Inherits DataList(Of History)
        Public Sub New(ByVal Records As IEnumerable(Of History))
            MyBase.New(Records)
        End Sub
    End Class

    Public Class HistoryManager
        Inherits LinkedRecordManager(Of History)
        Private ReadOnly colTypes As HistoryType() = {"Call Completed", "Meeting Held", "To-do Done", "E-mail Sent", "Attachment", "Field Changed"}.Select(Function(n) New HistoryType With {.Name = n}).ToArray
        Friend Sub New(ByVal Framework As ActFramework)
            MyBase.New(Framework)
        End Sub

        ''' <summary>
        ''' The history type of that name, ignoring case; Nothing when there is none.
        ''' </summary>
        Public Function GetHistoryType(ByVal Name As String) As HistoryType
            Return colTypes.FirstOrDefault(Function(t) String.Equals(t.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function Create(ByVal Contacts As ContactList, ByVal Type As HistoryType, ByVal IsPrivate As Boolean, ByVal StartTime As Date, ByVal EndTime As Date, ByVal Regarding As String, ByVal Details As String, ByVal Attachment As SupplementalFiles.Attachment) As History
            If Type Is Nothing Then Throw New ArgumentNullException("Type", "A history needs a type.")
            Return MyBase.Create(New History With {.HistoryType = Type, .IsPrivate = IsPrivate, .StartTime = StartTime, .EndTime = EndTime, .Regarding = Regarding, .Details = Details, .Attachment = Attachment}, Contacts)
        End Function

        Public Function CreateHistory(ByVal Contact As Contact, ByVal RegardingID As Guid, ByVal Type As HistoryType, ByVal IsPrivate As Boolean, ByVal StartTime As Date, ByVal EndTime As Date, ByVal Regarding As String, ByVal Details As String) As History
            Return Create(New ContactList({Contact}), Type, IsPrivate, StartTime, EndTime, Regarding, Details, Nothing)
        End Function

        Public Function CreateHistory(ByVal Contacts As ContactList, ByVal RegardingID As Guid, ByVal Type As HistoryType, ByVal IsPrivate As Boolean, ByVal StartTime As Date, ByVal EndTime As Date, ByVal Regarding As String, ByVal Details As String, Optional ByVal Attachment As SupplementalFiles.Attachment = Nothing) As History
            Return Create(Contacts, Type, IsPrivate, StartTime, EndTime, Regarding, Details, Attachment)
        End Function

        Public Function CreateHistory(ByVal Groups As GroupList, ByVal RegardingID As Object, ByVal Type As HistoryType, ByVal IsPrivate As Boolean, ByVal StartTime As Date, ByVal EndTime As Date, ByVal Regarding As String, ByVal Details As String, ByVal Attachment As SupplementalFiles.Attachment, ByVal ManagerID As Guid) As History
            Dim objHistory As History = Create(Nothing, Type, IsPrivate, StartTime, EndTime, Regarding, Details, Attachment)
            objHistory.GroupList = Groups
            objHistory.ManageUserID = ManagerID
            Return objHistory
        End Function

        Public Function CreateHistory(ByVal Contacts As ContactList, ByVal Groups As GroupList, ByVal Companies As CompanyList, ByVal Opportunities As OpportunityList, ByVal RegardingID As Guid, ByVal Type As HistoryType, ByVal IsPrivate As Boolean, ByVal StartTime As Date, ByVal EndTime As Date, ByVal Regarding As String, ByVal Details As String, ByVal Attachment As SupplementalFiles.Attachment, ByVal ManagerID As Guid, ByVal CreatorID As Guid) As History
            Dim objHistory As History = Create(Contacts, Type, IsPrivate, StartTime, EndTime, Regarding, Details, Attachment)
            objHistory.GroupList = Groups
            objHistory.CompanyList = Companies
            objHistory.OpportunityList = Opportunities
            objHistory.ManageUserID = ManagerID
            If objHistory.Linked.Values.All(Function(l) l.Count = 0) Then Throw New ArgumentException("A history must belong to a contact, group, company or opportunity.")
            Return objHistory
        End Function

        ''' <summary>
        ''' The saved histories linked to Record, or all of them.
        ''' </summary>
        Public Function GetHistories(Optional ByVal Sort As HistorySortCriteria = Nothing, Optional ByVal Record As MutableEntities.MutableEntity = Nothing) As HistoryList
            ' Sort is ignored in this stub, so the order of the returned histories does not follow
            ' the criteria, unlike the SDK, which sorts the histories by them.
            Return New HistoryList(All().Where(Function(h) Record Is Nothing OrElse h.IsLinkedTo(Record)))
        End Function
    End Class
End Namespace

Namespace Act.Framework.Activities
    Public Enum StandardActivityType
        [Call]
        Meeting
        ToDo
    End Enum

    Public Enum StandardActivityPriority
        Low
        Medium
        High
    End Enum

    Public Enum FirstInstanceRestriction
        AllInstances
        FirstInstance
    End Enum

    Public Class ActivityType
        Public Property Name As String
    End Class

    Public Class ActivityPriority
        Public Property Name As String
    End Class

    Public Class ActivityRecurSpec
        Public Property Frequency As String
        Public Property Occurrences As Integer
    End Class

    Public Class ActivityContactCollection
        Inherits List(Of Contact)
    End Class

    Public Enum ActivityField
        OwnerMemberID
        OccurTime
        Regarding
    End Enum

    Public Class ActivityFieldDescriptor
        Public ReadOnly Property Field As ActivityField
        Public Sub New(ByVal Field As ActivityField)
            Me.Field = Field
        End Sub
        ''' <summary>
        ''' The activity's value of this field; OwnerMemberID is 1 for an activity the current user
        ''' organizes and 0 for any other.
        ''' </summary>
        Public Function GetValue(ByVal Activity As Activity) As Object
            Select Case Field
                Case ActivityField.OccurTime : Return Activity.OccurTime
                Case ActivityField.Regarding : Return Activity.Regarding
                Case Else : Return CByte(If(Activity.OrganizerID = Activity.Framework.CurrentUser.ID, 1, 0))
            End Select
        End Function
    End Class

    Public Class ActivitySortCriteria
        Public ReadOnly Property Field As ActivityFieldDescriptor
        Public ReadOnly Property Direction As ListSortDirection
        Public Sub New(ByVal Field As ActivityFieldDescriptor, ByVal Direction As ListSortDirection)
            Me.Field = Field
            Me.Direction = Direction
        End Sub
    End Class

    ''' <summary>
    ''' Met by an activity whose value of the field is one of the values (or the value).
    ''' </summary>
    Public Class ActivityInFilterCriteria
        Public ReadOnly Property Field As ActivityFieldDescriptor
        Public ReadOnly Property Values As Object
        Public Sub New(ByVal Field As ActivityFieldDescriptor, ByVal Values As Object)
            Me.Field = Field
            Me.Values = Values
        End Sub
        Friend Function IsMetBy(ByVal Activity As Activity) As Boolean
            Dim objValue As Object = Field.GetValue(Activity)
            If TypeOf Values Is IEnumerable AndAlso Not TypeOf Values Is String Then Return CType(Values, IEnumerable).Cast(Of Object).Any(Function(v) Equals(v, objValue))
            Return Equals(Values, objValue)
        End Function
    End Class

    Public Class Activity
        Inherits LinkedRecord
        Public Property ActivityId As Guid
            Get
                Return ID
            End Get
            Set(ByVal value As Guid)
                ID = value
            End Set
        End Property
        Public Property Type As ActivityType
        Public Property Regarding As String
        Public Property OccurTime As Date
        Public Property OccurEndTime As Date
        Public Property IsTimeless As Boolean
        Public Property IsAlarmed As Boolean
        Public Property LeadMinutes As Integer
        Public Property Priority As ActivityPriority
        Public Property BannerColor As System.Drawing.Color
        Public Property Location As String
        Public Property RecurSpec As ActivityRecurSpec
        Public Property OrganizerID As Guid

        ''' <summary>
        ''' The start time as the activity list shows it; "None" for a timeless activity.
        ''' </summary>
        Public ReadOnly Property ListDisplayOccurTime As String
            Get
                Return If(IsTimeless, "None", OccurTime.ToString("h:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
            End Get
        End Property
        Public ReadOnly Property ListDisplayOccurEndTime As String
            Get
                Return If(IsTimeless, "None", OccurEndTime.ToString("h:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A new activity being filled in; Update saves it with its contacts and organizer.
    ''' </summary>
    Public Class ActivityTemplate
        Inherits Activity
        Public ReadOnly Property ActivityContacts As New ActivityContactCollection
        Public Property Organizer As CalendarDelegates.CalendarDelegateGrantor
        Public Sub SetCompanies(ByVal Companies As CompanyList)
            CompanyList = Companies
        End Sub
        Public Sub SetGroups(ByVal Groups As GroupList)
            GroupList = Groups
        End Sub
        Public Sub SetOpportunities(ByVal Opportunities As OpportunityList)
            OpportunityList = Opportunities
        End Sub
        Public Sub SetRecordManagerID(ByVal ID As Guid)
            ManageUserID = ID
        End Sub
        Public Overrides Sub Update()
            If Type Is Nothing Then Throw New InvalidOperationException("An activity needs a type.")
            IDsOf("Contacts").Clear()
            IDsOf("Contacts").AddRange(ActivityContacts.Select(Function(c) c.ID))
            If Organizer IsNot Nothing Then OrganizerID = Organizer.UserId
            MyBase.Update()
        End Sub
    End Class

    Public Class ActivityList
        Inherits DataList(Of Activity)
        ''' <summary>
        ''' The activities ordered by the field.
        ''' </summary>
        Public Sub New(ByVal Activities() As Activity, ByVal Field As ActivityFieldDescriptor, ByVal Direction As ListSortDirection)
            MyBase.New(If(Direction = ListSortDirection.Ascending, Activities.OrderBy(Function(a) If(a Is Nothing, Nothing, Field.GetValue(a))), Activities.OrderByDescending(Function(a) If(a Is Nothing, Nothing, Field.GetValue(a)))))
        End Sub
    End Class

    Public Class ActivityManager
        Inherits LinkedRecordManager(Of Activity)
        Private ReadOnly colTypes As ActivityType() = {"Call", "Meeting", "To-do"}.Select(Function(n) New ActivityType With {.Name = n}).ToArray
        Private ReadOnly colPriorities As ActivityPriority() = {"Low", "Medium", "High"}.Select(Function(n) New ActivityPriority With {.Name = n}).ToArray
        Friend Sub New(ByVal Framework As ActFramework)
            MyBase.New(Framework)
        End Sub

        Public Function GetActivityType(ByVal Type As StandardActivityType) As ActivityType
            Return colTypes(Type)
        End Function

        Public Function GetActivityPriority(ByVal Priority As StandardActivityPriority) As ActivityPriority
            Return colPriorities(Priority)
        End Function

        ''' <summary>
        ''' The priority of that name, ignoring case; Nothing when there is none.
        ''' </summary>
        Public Function GetActivityPriority(ByVal Name As String) As ActivityPriority
            Return colPriorities.FirstOrDefault(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' A new activity organized by the current user, at medium priority.
        ''' </summary>
        Public Function CreateActivity() As ActivityTemplate
            Dim objTemplate As ActivityTemplate = CType(Create(New ActivityTemplate, Nothing), ActivityTemplate)
            objTemplate.Priority = colPriorities(StandardActivityPriority.Medium)
            objTemplate.OrganizerID = Framework.CurrentUser.ID
            Return objTemplate
        End Function

        Public Function CreateActivity(ByVal Type As ActivityType, ByVal StartTime As Date, ByVal EndTime As Date, ByVal OrganizerID As Guid) As ActivityTemplate
            Dim objTemplate As ActivityTemplate = CreateActivity()
            objTemplate.Type = Type
            objTemplate.OccurTime = StartTime
            objTemplate.OccurEndTime = EndTime
            objTemplate.OrganizerID = OrganizerID
            objTemplate.ManageUserID = OrganizerID
            Return objTemplate
        End Function

        Public Function GetActivitiesForContact(ByVal Contact As Contact, ByVal Restriction As FirstInstanceRestriction) As ActivityList
            Return New ActivityList(All().Where(Function(a) a.IsLinkedTo(Contact)).ToArray, New ActivityFieldDescriptor(ActivityField.OccurTime), ListSortDirection.Ascending)
        End Function

        ''' <summary>
        ''' The activities that meet every filter and overlap StartTime to EndTime, in the sort's
        ''' order.
        ''' </summary>
        Public Function GetActivityList(ByVal Sort As ActivitySortCriteria, ByVal Filters() As ActivityInFilterCriteria, ByVal StartTime As Date, ByVal EndTime As Date) As ActivityList
            Dim colFound = All().Where(Function(a) a.OccurEndTime >= StartTime AndAlso a.OccurTime <= EndTime AndAlso (Filters Is Nothing OrElse Filters.All(Function(f) f.IsMetBy(a))))
            Return New ActivityList(colFound.ToArray, Sort.Field, Sort.Direction)
        End Function
    End Class
End Namespace
