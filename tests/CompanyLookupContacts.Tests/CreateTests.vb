Imports Act.Framework.Activities
Imports Act.Framework.Histories

''' <summary>
''' Tests for the record-creating helpers. Each test calls a helper, then reads the saved note,
''' history, activity or opportunity back through ACTFM and checks its fields and links.
''' </summary>
Public Class CreateTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for each Fact, so each test gets its own H. The
    ''' tests read back with Single and exact counts, so each one relies on starting with none of
    ''' its own records saved.
    ''' </summary>
    Private ReadOnly H As New Host
    ''' <summary>
    ''' Start of the one-hour window used by every history and activity here.
    ''' HistoriesCarryTheirAttachments expects an end time of this plus 90 seconds.
    ''' </summary>
    Private ReadOnly dtStart As Date = #2026-03-02 09:00:00#
    Private ReadOnly dtEnd As Date = #2026-03-02 10:00:00#

    ''' <summary>
    ''' Looked up again on each call. The last assertion of
    ''' ACTCreateHistorySavesEachOverloadWithItsLinks therefore holds only if separate lookups give
    ''' equal HistoryType values.
    ''' </summary>
    Private Function HistoryType() As HistoryType
        Return ACTFM.Histories.GetHistoryType("Call Completed")
    End Function

    ''' <summary>
    ''' Wraps the records in a ContactList so that the list overloads of the helpers can be called.
    ''' </summary>
    Private Function Contacts(ParamArray Records() As Contact) As ContactList
        Return New ContactList(Records)
    End Function

    ''' <summary>
    ''' Returns the one saved record whose Regarding equals the text. Single throws when there is
    ''' none or more than one, so every record in a test is given a distinct Regarding. Any T other
    ''' than History reads the activity list over all dates, sorted by OccurTime. r is typed Object,
    ''' so r.Regarding is bound late.
    ''' </summary>
    Private Function Saved(Of T As Act.Framework.LinkedRecord)(ByVal Regarding As String) As T
        Dim colAll As IEnumerable = If(GetType(T) Is GetType(History), CType(ACTFM.Histories.GetHistories(), IEnumerable), ACTFM.Activities.GetActivityList(New ActivitySortCriteria(New ActivityFieldDescriptor(ActivityField.OccurTime), ComponentModel.ListSortDirection.Ascending), Nothing, Date.MinValue, Date.MaxValue))
        Return colAll.Cast(Of Object).Where(Function(r) r.Regarding = Regarding).Cast(Of T).Single
    End Function

    <Fact>
    Public Sub ACTCreateNoteSavesANoteOnTheOpportunity()
        Dim objOpportunity As Opportunity = H.NewOpportunity("Big Deal", 1000)
        Assert.True(ACTCreateNote(objOpportunity, dtStart, "Talked terms"))
        ' GetTempFileName creates an empty file, so the attachment path passed below exists on
        ' disk. The note's DisplayName is expected to be "quote.pdf", taken from the name argument
        ' rather than the temp file's own name.
        Dim strFile As String = IO.Path.GetTempFileName
        Assert.True(ACTCreateNote(objOpportunity, dtStart, "Sent the quote", strFile, "quote.pdf", True))
        Dim colNotes = ACTFM.Notes.GetNotes()
        ' Equal on the two sequences also checks order, so the notes must come back in the order
        ' they were made.
        Assert.Equal({"Talked terms", "Sent the quote"}, colNotes.Select(Function(n) n.NoteText))
        Assert.All(colNotes, Sub(n) Assert.Equal(objOpportunity.ID, n.OpportunityList(0).ID))
        Assert.Equal("quote.pdf", colNotes(1).Attachment.DisplayName)
        Assert.True(colNotes(1).IsPrivate)
        ' A note with no opportunity is expected to fail with False rather than throw.
        Assert.False(ACTCreateNote(Nothing, dtStart, "No opportunity"))
    End Sub

    <Fact>
    Public Sub ACTCreateHistorySavesEachOverloadWithItsLinks()
        Dim objOpportunity As Opportunity = H.NewOpportunity("Big Deal", 1000)
        Dim colCompanies As New CompanyList({H.Northwind})
        Dim colGroups As New GroupList({H.KeyAccounts})
        Assert.True(ACTCreateHistory(H.Ann, HistoryType, "one contact", dtStart, dtEnd, "d"))
        Assert.True(ACTCreateHistory(H.KeyAccounts, HistoryType, "one group", dtStart, dtEnd, "d"))
        Assert.True(ACTCreateHistory(Contacts(H.Ann, H.Bob), HistoryType, "lists", dtStart, dtEnd, "d", colCompanies, colGroups))
        Assert.True(ACTCreateHistory(Contacts(H.Cal), HistoryType, "all lists", dtStart, dtEnd, "d", colCompanies, colGroups, ACTFM.Opportunities.GetOpportunityAsOpportunityList(objOpportunity)))
        ' Every list is Nothing here. The assertion on "no contacts" below expects the history to
        ' be linked to the current user's own record (MyRecord) instead.
        Assert.True(ACTCreateHistory(CType(Nothing, ContactList), HistoryType, "no contacts", dtStart, dtEnd, "d", CType(Nothing, CompanyList), CType(Nothing, GroupList), CType(Nothing, OpportunityList)))
        Assert.True(ACTCreateHistory(Contacts(H.Ann), HistoryType, "managed", dtStart, dtEnd, "d", H.Pat.ID))
        Assert.True(ACTCreateHistory(Contacts(H.Ann), HistoryType, "private", dtStart, dtEnd, "d", H.Pat.ID, True))
        Assert.True(ACTCreateHistory(Contacts(H.Ann), HistoryType, "with company", dtStart, dtEnd, "d", H.Pat.ID, False, colCompanies))
        Assert.True(ACTCreateHistory(Contacts(H.Ann), HistoryType, "with group", dtStart, dtEnd, "d", H.Pat.ID, False, colGroups))
        ' This overload returns the new history's Guid, which is checked against the saved
        ' record's ID below.
        Dim gID As Guid = ACTCreateHistoryReturnID(Contacts(H.Bob), HistoryType, "returns its ID", dtStart, dtEnd, "d")
        ' A Nothing history type is expected to give False, and nothing is saved under "no type".
        Assert.False(ACTCreateHistory(Contacts(H.Ann), Nothing, "no type", dtStart, dtEnd, "d"))

        Assert.Equal(H.Ann.ID, Saved(Of History)("one contact").ContactList(0).ID)
        Assert.Equal(H.KeyAccounts.ID, Saved(Of History)("one group").GroupList(0).ID)
        Dim objLists As History = Saved(Of History)("lists")
        ' The expected text lists the contacts' names joined by commas in the order they were
        ' passed: Ann, then Bob.
        Assert.Equal("Ann Lee,Bob Stone", Host.Names(objLists.ContactList))
        Assert.Equal(H.Northwind.ID, objLists.CompanyList(0).ID)
        Assert.Equal(objOpportunity.ID, Saved(Of History)("all lists").OpportunityList(0).ID)
        Assert.Equal(ACTFM.CurrentUser.MyRecord, Saved(Of History)("no contacts").ContactList(0).ID)
        Assert.Equal(H.Pat.ID, Saved(Of History)("managed").ManageUserID)
        Assert.True(Saved(Of History)("private").IsPrivate)
        Assert.Equal(H.Northwind.ID, Saved(Of History)("with company").CompanyList(0).ID)
        Assert.Equal(H.KeyAccounts.ID, Saved(Of History)("with group").GroupList(0).ID)
        Assert.Equal(gID, Saved(Of History)("returns its ID").ID)
        Assert.Equal(HistoryType, Saved(Of History)("one contact").HistoryType)
    End Sub

    <Fact>
    Public Sub HistoriesCarryTheirAttachments()
        ' "minutes" is 7 characters. WriteAllText's default UTF-8 adds no byte-order mark, so the
        ' FileSize assertion further down expects 7 bytes.
        Dim strFile As String = IO.Path.Combine(IO.Path.GetTempPath, "minutes.txt")
        IO.File.WriteAllText(strFile, "minutes")
        Assert.True(ACTCreateHistory(Contacts(H.Ann), HistoryType, "attached", dtStart, dtEnd, "d", H.Pat.ID, False, Nothing, Nothing, strFile, True))
        Assert.Equal("minutes.txt", Saved(Of History)("attached").Attachment.DisplayName)
        ' A path that does not exist, passed with False, is expected to be saved as a shortcut
        ' named from the file name with .lnk ("report.lnk"), whose FilePath does not exist on
        ' disk.
        Assert.True(ACTCreateHistory(Contacts(H.Ann), HistoryType, "shortcut", dtStart, dtEnd, "d", H.Pat.ID, False, Nothing, Nothing, "/nowhere/report.pdf", False))
        Dim objShortcut As History = Saved(Of History)("shortcut")
        Assert.Equal("report.lnk", objShortcut.Attachment.DisplayName)
        Assert.False(IO.File.Exists(objShortcut.Attachment.FilePath))

        ' The returned text is expected to be the new history's ID. The last argument, 90, is
        ' expected to set EndTime to dtStart plus 90 seconds: 09:00:00 becomes 09:01:30.
        Dim strID As String = ACTCreateAttachment(Contacts(H.Bob), strFile, dtStart, "filed", "d", "Attachment", Nothing, Nothing, Nothing, 90)
        Dim objFiled As History = Saved(Of History)("filed")
        Assert.Equal(objFiled.ID.ToString, strID)
        Assert.Equal(dtStart.AddSeconds(90), objFiled.EndTime)
        Assert.Equal(7L, objFiled.Attachment.FileSize)
        ' For a missing file, the returned text is expected to contain "FileInfo" instead of an
        ' ID.
        Assert.Contains("FileInfo", ACTCreateAttachment(Nothing, "/nowhere/x.txt", dtStart, "missing", "", "Attachment", Nothing, Nothing, Nothing, 0))
    End Sub

    <Fact>
    Public Sub ACTCreateActivitySavesEachOverload()
        Dim objMeeting As ActivityType = ACTFM.Activities.GetActivityType(StandardActivityType.Meeting)
        Dim objOpportunity As Opportunity = H.NewOpportunity("Big Deal", 1000)
        Dim colOpportunities As OpportunityList = ACTFM.Opportunities.GetOpportunityAsOpportunityList(objOpportunity)
        ' The RecordManager text "pat" is expected to resolve to H.Pat as organizer.
        Assert.True(ACTCreateActivity(H.Ann, dtStart, dtEnd, objMeeting, "for pat", RecordManager:="pat", Priority:="High"))
        Dim gID As Guid = ACTCreateActivity(H.Bob, dtStart, dtEnd, objMeeting, "located", "Room 4", Details:="agenda")
        ' FileBytes are expected to be written to a file under FileName. The literal {1, 2, 3} is
        ' an Integer array, so the assertion below turns the read bytes into Integer before
        ' comparing the two sequences.
        Assert.True(ACTCreateActivity(Contacts(H.Ann, H.Bob), dtStart, dtEnd, objMeeting, "with file", Priority:="Low", FileBytes:={1, 2, 3}, FileName:="plan.pdf", ComList:=New CompanyList({H.Northwind}), OList:=colOpportunities))
        ' As with histories, a Nothing contact argument is expected to fall back to the current
        ' user's own record.
        Assert.True(ACTCreateActivity(Nothing, New CompanyList({H.Contoso}), New GroupList({H.Prospects}), colOpportunities, dtStart, dtEnd, objMeeting, "linked"))
        Assert.True(ACTCreateActivity(Contacts(H.Cal), Nothing, New GroupList({H.KeyAccounts}), dtStart, dtEnd, objMeeting, "scheduled", ScheduledFor:="Pat Sales", Priority:="High"))
        Assert.True(ACTCreateActivityWithUser(Contacts(H.Ann, H.Cal), dtStart, dtEnd, objMeeting, "with user", RecordManager:="Pat Sales", Priority:="Low"))
        ' ScheduledFor names two people, but the assertions below expect the contact list to hold
        ' only "Ann Lee". They also expect the missing attachment path, which has no extension, to
        ' become "minutes.lnk".
        Assert.True(ACTCreateActivity(CType(Nothing, ContactList), Nothing, Nothing, dtStart, dtEnd, objMeeting, "for two", ScheduledFor:="Pat Sales;Ann Lee", AttachmentPath:="/nowhere/minutes"))
        ' RecordManagerUser is expected to set only the manager: the organizer stays the current
        ' user.
        Assert.True(ACTCreateActivity(Contacts(H.Cal), Nothing, Nothing, dtStart, dtEnd, objMeeting, "managed by pat", RecordManagerUser:=H.Pat))
        Assert.True(ACTCreateActivity(Contacts(H.Ann), dtStart, dtEnd, objMeeting, "notes", FileBytes:={1}, FileName:="notes.docx"))
        ' Same FileName as the call before. The assertions expect this second file to be saved
        ' under a different name that starts with "notes - " and keeps ".docx".
        Assert.True(ACTCreateActivity(Contacts(H.Ann), dtStart, dtEnd, objMeeting, "notes again", FileBytes:={2}, FileName:="notes.docx"))

        Dim objForPat As Activity = Saved(Of Activity)("for pat")
        Assert.Equal(H.Pat.ID, objForPat.OrganizerID)
        Assert.Equal("High", objForPat.Priority.Name)
        Assert.Equal(H.Ann.ID, objForPat.ContactList(0).ID)
        Dim objLocated As Activity = Saved(Of Activity)("located")
        Assert.Equal(gID, objLocated.ActivityId)
        Assert.Equal("Room 4", objLocated.Location)
        Dim objWithFile As Activity = Saved(Of Activity)("with file")
        Assert.Equal("plan.pdf", objWithFile.Attachment.DisplayName)
        Assert.Equal({1, 2, 3}, IO.File.ReadAllBytes(objWithFile.Attachment.FilePath).Select(Function(b) CInt(b)))
        Assert.Equal(objOpportunity.ID, objWithFile.OpportunityList(0).ID)
        Dim objLinked As Activity = Saved(Of Activity)("linked")
        Assert.Equal(ACTFM.CurrentUser.MyRecord, objLinked.ContactList(0).ID)
        Assert.Equal(H.Contoso.ID, objLinked.CompanyList(0).ID)
        Assert.Equal(H.Prospects.ID, objLinked.GroupList(0).ID)
        Dim objScheduled As Activity = Saved(Of Activity)("scheduled")
        Assert.Equal(H.Pat.ID, objScheduled.OrganizerID)
        Assert.Equal(H.KeyAccounts.ID, objScheduled.GroupList(0).ID)
        Dim objWithUser As Activity = Saved(Of Activity)("with user")
        Assert.Equal("Low", objWithUser.Priority.Name)
        Assert.Equal(H.Pat.ID, objWithUser.OrganizerID)
        Assert.Equal(H.Pat.ID, objWithUser.ManageUserID)
        Dim objForTwo As Activity = Saved(Of Activity)("for two")
        Assert.Equal("Ann Lee", Host.Names(objForTwo.ContactList))
        Assert.Equal("minutes.lnk", objForTwo.Attachment.DisplayName)
        Dim objManaged As Activity = Saved(Of Activity)("managed by pat")
        Assert.Equal(ACTFM.CurrentUser.ID, objManaged.OrganizerID)
        Assert.Equal(H.Pat.ID, objManaged.ManageUserID)
        Dim strRenamed As String = IO.Path.GetFileName(Saved(Of Activity)("notes again").Attachment.FilePath)
        Assert.StartsWith("notes - ", strRenamed)
        Assert.EndsWith(".docx", strRenamed)
        ' With a Nothing activity type, this overload is expected to return Guid.Empty rather than
        ' throw.
        Assert.Equal(Guid.Empty, ACTCreateActivity(H.Bob, dtStart, dtEnd, Nothing, "no type", ""))
    End Sub

    <Fact>
    Public Sub NewActivitiesAndTemplates()
        Dim objCall As ActivityType = ACTFM.Activities.GetActivityType(StandardActivityType.Call)
        ' ACTGetNewActivity is expected to save at once, so Saved finds it under "call back" with
        ' the 15 lead minutes passed.
        Dim objActivity As Activity = ACTGetNewActivity(H.Cal, dtStart, dtEnd, objCall, "call back", False, True, 15, "d")
        Assert.Equal(Saved(Of Activity)("call back").ActivityId, objActivity.ActivityId)
        Assert.Equal(15, objActivity.LeadMinutes)
        ' The template is expected to be unsaved until Update: Cal's first-instance count stays 1
        ' and becomes 2 only after Update.
        Dim objTemplate As ActivityTemplate = ACTGetNewActivityTemplate(H.Cal, dtStart, dtEnd, objCall, "not yet", True, False, 0, "d")
        Assert.True(objTemplate.IsTimeless)
        Assert.Equal(1, ACTFM.Activities.GetActivitiesForContact(H.Cal, FirstInstanceRestriction.FirstInstance).Count)
        objTemplate.Update()
        Assert.Equal(2, ACTFM.Activities.GetActivitiesForContact(H.Cal, FirstInstanceRestriction.FirstInstance).Count)
    End Sub

    <Fact>
    Public Sub ACTCreateOpportunitySavesItLinkedToTheContact()
        Dim objProduct As New Product With {.Name = "Widget", .Price = 10D, .ItemNumber = "W-1"}
        ' The {2} array pairs by position with {objProduct}, giving a quantity of 2. Stage
        ' argument 1 is expected to pick "Needs Assessment".
        Dim objOpportunity As Opportunity = ACTCreateOpportunity(H.Bob, "Widgets for Bob", 50, #2026-06-30#, True, 0, 1, 20, {objProduct}, {2})
        ' Passing Nothing is expected to return every opportunity. Single proves that this call
        ' saved exactly one.
        Dim objSaved As Opportunity = ACTFM.Opportunities.GetOpportunities(Nothing).Cast(Of Opportunity).Single
        Assert.Equal(objOpportunity.ID, objSaved.ID)
        Assert.Equal("Widgets for Bob", objSaved.Name)
        Assert.Equal("Needs Assessment", objSaved.Stage.Name)
        Assert.Equal(OpportunityStatus.Open, objSaved.Status)
        Assert.Equal(#2026-06-30#, objSaved.EstimatedCloseDate)
        Assert.True(objSaved.IsPrivate)
        Assert.Equal("Bob Stone", Host.Names(objSaved.GetContacts(Nothing)))
        Assert.Equal(2.0, objSaved.GetProducts.Single.Quantity)
        Assert.Equal(20D, objSaved.Amount)
        ' Stage argument 9 is expected to throw IndexOutOfRangeException, so the stage is picked
        ' by index and 9 is past the end.
        Assert.Throws(Of IndexOutOfRangeException)(Function() ACTCreateOpportunity(H.Bob, "No such stage", 50, Today, False, 0, 9, 0))
    End Sub
End Class
