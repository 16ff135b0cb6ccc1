' Creates histories and activities through the shared ACTFM framework object and links them to
' contacts, and optionally to companies, groups and opportunities. Each creator fills a history or
' activity template from its arguments and commits it with Update. ACTGetNewActivityTemplate is
' the exception: it leaves the commit to its caller. A record manager is matched by name against
' the user list, which three methods cache in MyUsers until ForgetUsers clears it. Failures
' surface differently per method: as a log string, a message box followed by False, Guid.Empty, or
' Nothing.
Imports System.IO
Imports Act.Framework.Activities
Imports Act.Framework.Contacts
Imports Act.Framework.Users


Partial Module ACTFMFunctions

    ''' <summary>
    ''' Users list shared by the delegate-aware creators; filled from ACTFM.Users.Users on first use
    ''' and reused until ForgetUsers sets it back to Nothing.
    ''' </summary>
    Private MyUsers As User()

    ''' <summary>
    ''' Forgets the cached users, as when the module is reloaded.
    ''' </summary>
    Friend Sub ForgetUsers()
        ' The next creator that needs users reloads the list, so users added since the first load
        ' become matchable.
        MyUsers = Nothing
    End Sub

    ''' <summary>
    ''' Records a file as an attachment on a new history and returns the history's ID as text. On
    ''' any failure it instead returns a multi-line trace, so a caller gets either an ID string or a
    ''' log and has to tell them apart.
    ''' </summary>
    Public Function ACTCreateAttachment(ByVal Contacts As ContactList, ByVal File As String, ByVal TimeStamp As DateTime, ByVal Regarding As String, ByVal Details As String, ByVal HistoryType As String, ByVal ComList As Act.Framework.Companies.CompanyList, ByVal GList As Act.Framework.Groups.GroupList, ByVal OList As Act.Framework.Opportunities.OpportunityList, ByVal Duration As Integer) As String
        Dim strStep As String = ""
        Dim strResult As String = ""
        ' strResult grows into a step-by-step trace; it is returned only from the Catch block.
        strResult = "file = " & File & ControlChars.CrLf

        Try
            strStep = "histype"
            Dim histype As Act.Framework.Histories.HistoryType = ACTFM.Histories.GetHistoryType(HistoryType)
            ' An unknown type name is only logged; CreateHistory below still receives the Nothing
            ' value.
            If histype Is Nothing Then
                strResult = strResult & "histype is nothing" & ControlChars.CrLf
            Else
                strResult = strResult & "histype = " & histype.Name & ControlChars.CrLf
            End If

            strStep = "displayname"
            ' Only the name part is shown, e.g. "C:\docs\q1.pdf" gives "q1.pdf".
            Dim sDisplayname As String = System.IO.Path.GetFileName(File)
            strResult = strResult & "displayname = " & GStr(sDisplayname) & ControlChars.CrLf

            strStep = "att"
            Dim att As Act.Framework.SupplementalFiles.Attachment = ACTFM.SupplementalFileManager.CreateAttachment(CType(2, Act.Framework.SupplementalFiles.AttachmentMate), File, sDisplayname, False)
            ' Reading FileInfo(File).Length throws if the file is missing, which sends control to
            ' the trace in Catch.
            strResult = strResult & GStr("att.FileSize = " & att.FileSize & ", FileInfo(file).Length = " & (New FileInfo(File)).Length) & ControlChars.CrLf

            strStep = "contacts"
            ' A Nothing or empty list falls back to the contact list built from the current user's
            ' MyRecord, so the history is never created without a contact.
            If Contacts Is Nothing Then
                Contacts = ACTFM.Contacts.GetContactsByID(Nothing, {ACTFM.CurrentUser.MyRecord})
            Else
                If Contacts.Count = 0 Then
                    Contacts = ACTFM.Contacts.GetContactsByID(Nothing, {ACTFM.CurrentUser.MyRecord})
                End If
            End If
            strResult = strResult & "Contacts.Count = " & GStr(Contacts.Count) & ControlChars.CrLf

            If Regarding Is Nothing Then Regarding = ""
            If Details Is Nothing Then Details = ""

            strResult = strResult & "timestamp = " & TimeStamp.ToString & ControlChars.CrLf

            strStep = "newhistory"
            ' The end time is TimeStamp plus Duration seconds, e.g. 10:00:00 with Duration 90 ends
            ' at 10:01:30. Regarding and Details were made non-null above.
            Dim NewHistory As Act.Framework.Histories.History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, histype, False, TimeStamp, TimeStamp.AddSeconds(Duration), Regarding, Details, att)

            strStep = "comlist"
            ' Nothing or empty lists leave whatever CreateHistory set; only non-empty lists
            ' replace the history's links.
            If Not ComList Is Nothing Then
                If ComList.Count > 0 Then
                    NewHistory.CompanyList = ComList
                End If
            End If

            strStep = "glist"
            If Not GList Is Nothing Then
                If GList.Count > 0 Then
                    NewHistory.GroupList = GList
                End If
            End If

            strStep = "olist"
            If Not OList Is Nothing Then
                If OList.Count > 0 Then
                    NewHistory.OpportunityList = OList
                End If
            End If

            strStep = "update"
            NewHistory.Update()

            Return NewHistory.ID.ToString

        Catch ex As Exception
            ' Walks the whole InnerException chain, appending each message and stack trace to the
            ' log.
            strResult = strResult & ex.Message & ControlChars.CrLf & ex.StackTrace
            Dim iex As Exception = ex
            While iex.InnerException IsNot Nothing
                strResult = strResult & iex.InnerException.Message & ControlChars.CrLf & iex.InnerException.StackTrace & ControlChars.CrLf
                iex = iex.InnerException
                System.Threading.Thread.Sleep(50)
            End While
            Return strResult
        End Try

    End Function


    ''' <summary>
    ''' Creates and saves an activity for one contact and returns True, or shows the error in a
    ''' message box and returns False. A RecordManager that names a user with a calendar delegate
    ''' grant makes the activity under that user.
    ''' </summary>
    Public Function ACTCreateActivity(ByVal Contact As Act.Framework.Contacts.Contact,
                                      ByVal StartDateTime As Date,
                                      ByVal EndDateTime As Date,
                                      ByVal ActivityType As Act.Framework.Activities.ActivityType,
                                      ByVal Regarding As String,
                                      Optional ByVal IsTimeless As Boolean = False,
                                      Optional ByVal IsAlarmed As Boolean = False,
                                      Optional ByVal AlarmLeadMinutes As Integer = 0,
                                      Optional ByVal Details As String = "",
                                      Optional ByVal RecordManager As String = "",
                                      Optional ByVal Priority As String = "Medium",
                                      Optional ByVal Color As Integer = -16777216) As Boolean

        Try
            Dim actTemplate As ActivityTemplate = Nothing
            Dim chosenUser As User = Nothing
            Dim delegator As Act.Framework.CalendarDelegates.CalendarDelegateGrantor = Nothing

            If MyUsers Is Nothing Then MyUsers = ACTFM.Users.Users
            For Each chosenUser In MyUsers
                ' Matching is case-insensitive on either display name or logon name, and the first
                ' hit ends the search.
                If chosenUser.DisplayName.ToUpper = RecordManager.ToUpper Or chosenUser.UserLogOn.ToUpper = RecordManager.ToUpper Then
                    delegator = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(chosenUser.MyRecord)
                    Exit For
                End If
            Next

            ' A delegate grant is required; a matched user without one falls through to the
            ' parameterless CreateActivity, with every field then set below.
            If Not delegator Is Nothing Then
                actTemplate = ACTFM.Activities.CreateActivity(ActivityType, StartDateTime, EndDateTime, chosenUser.ID)
            Else
                actTemplate = ACTFM.Activities.CreateActivity()
            End If

            actTemplate.ActivityContacts.Add(Contact)
            actTemplate.Regarding = GStr(Regarding)
            actTemplate.OccurTime = StartDateTime
            actTemplate.OccurEndTime = EndDateTime
            actTemplate.Type = ActivityType
            actTemplate.IsTimeless = IsTimeless

            If IsAlarmed Then
                actTemplate.IsAlarmed = True
                actTemplate.LeadMinutes = AlarmLeadMinutes
            End If

            actTemplate.Details = Details

            ' Priority is case-insensitive; a value other than LOW, MEDIUM or HIGH leaves the
            ' priority CreateActivity gave the template.
            Select Case Priority.ToUpper
                Case "LOW"
                    actTemplate.Priority = ACTFM.Activities.GetActivityPriority(StandardActivityPriority.Low)
                Case "MEDIUM"
                    actTemplate.Priority = ACTFM.Activities.GetActivityPriority(StandardActivityPriority.Medium)
                Case "HIGH"
                    actTemplate.Priority = ACTFM.Activities.GetActivityPriority(StandardActivityPriority.High)
            End Select

            ' The default -16777216 is &HFF000000, i.e. alpha 255 with red, green and blue 0,
            ' which FromArgb turns into opaque black.
            actTemplate.BannerColor = System.Drawing.Color.FromArgb(Color)

            actTemplate.Update()

            Return True
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ControlChars.CrLf & ex.StackTrace)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same user matching as the Boolean overload, but it also sets Location and an optional
    ''' recurrence. It returns the new ActivityId, or Guid.Empty on any error, without showing a
    ''' message.
    ''' </summary>
    Public Function ACTCreateActivity(ByVal Contact As Act.Framework.Contacts.Contact,
                                      ByVal StartDateTime As Date,
                                      ByVal EndDateTime As Date,
                                      ByVal ActivityType As Act.Framework.Activities.ActivityType,
                                      ByVal Regarding As String,
                                      ByVal Location As String,
                                      Optional ByVal IsTimeless As Boolean = False,
                                      Optional ByVal IsAlarmed As Boolean = False,
                                      Optional ByVal AlarmLeadMinutes As Integer = 0,
                                      Optional ByVal Details As String = "",
                                      Optional ByVal RecordManager As String = "",
                                      Optional ByVal RecurSpec As Act.Framework.Activities.ActivityRecurSpec = Nothing) As Guid

        Try
            Dim actTemplate As ActivityTemplate = Nothing
            Dim chosenUser As User = Nothing
            Dim delegator As Act.Framework.CalendarDelegates.CalendarDelegateGrantor = Nothing

            If MyUsers Is Nothing Then MyUsers = ACTFM.Users.Users
            For Each chosenUser In MyUsers
                If chosenUser.DisplayName.ToUpper = RecordManager.ToUpper Or chosenUser.UserLogOn.ToUpper = RecordManager.ToUpper Then
                    delegator = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(chosenUser.MyRecord)
                    Exit For
                End If
            Next

            If Not delegator Is Nothing Then
                actTemplate = ACTFM.Activities.CreateActivity(ActivityType, StartDateTime, EndDateTime, chosenUser.ID)
            Else
                actTemplate = ACTFM.Activities.CreateActivity()
            End If

            actTemplate.ActivityContacts.Add(Contact)
            actTemplate.Regarding = GStr(Regarding)
            actTemplate.OccurTime = StartDateTime
            actTemplate.OccurEndTime = EndDateTime
            actTemplate.Type = ActivityType
            actTemplate.IsTimeless = IsTimeless
            actTemplate.Location = GStr(Location)

            If IsAlarmed Then
                actTemplate.IsAlarmed = True
                actTemplate.LeadMinutes = AlarmLeadMinutes
            End If
            ' Blank or whitespace-only Details leave the template's details untouched.
            If GStr(Details).Trim.Length > 0 Then
                actTemplate.Details = Details
            End If

            ' Without a RecurSpec the activity keeps whatever recurrence CreateActivity gave it.
            If Not RecurSpec Is Nothing Then
                actTemplate.RecurSpec = RecurSpec
            End If

            actTemplate.Update()

            Return actTemplate.ActivityId
        Catch ex As Exception
            Return Guid.Empty
        End Try

    End Function

    ''' <summary>
    ''' Creates and saves an activity for one contact, then returns it re-read from the contact's
    ''' activity list. It returns Nothing on any error or if the saved activity is not found there.
    ''' </summary>
    Public Function ACTGetNewActivity(ByVal Contact As Act.Framework.Contacts.Contact,
                                      ByVal StartDateTime As Date,
                                      ByVal EndDateTime As Date,
                                      ByVal ActivityType As Act.Framework.Activities.ActivityType,
                                      ByVal Regarding As String,
                                      ByVal IsTimeless As Boolean,
                                      ByVal IsAlarmed As Boolean,
                                      ByVal AlarmLeadMinutes As Integer,
                                      ByVal Details As String) As Act.Framework.Activities.Activity

        On Error GoTo errh

        Dim actTemplate As ActivityTemplate = Nothing
        ' No record manager is chosen here; the parameterless CreateActivity is used as is.
        actTemplate = ACTFM.Activities.CreateActivity()

        actTemplate.ActivityContacts.Add(Contact)
        actTemplate.Regarding = GStr(Regarding)
        actTemplate.OccurTime = StartDateTime
        actTemplate.OccurEndTime = EndDateTime
        actTemplate.Type = ActivityType
        actTemplate.IsTimeless = IsTimeless

        If IsAlarmed Then
            actTemplate.IsAlarmed = True
            actTemplate.LeadMinutes = AlarmLeadMinutes
        End If

        actTemplate.Details = Details
        actTemplate.Update()

        ' FirstInstance restricts the search to the first occurrence of each activity, so one
        ' entry can match the new ActivityId.
        Dim vActivities As Act.Framework.Activities.ActivityList = ACTFM.Activities.GetActivitiesForContact(Contact, FirstInstanceRestriction.FirstInstance)
        Dim actToShow As Act.Framework.Activities.Activity = Nothing
        Dim i As Integer
        For i = 0 To vActivities.Count - 1
            ' IDs are compared as strings. The loop does not stop early, so the last match is
            ' kept.
            If vActivities(i).ActivityId.ToString = actTemplate.ActivityId.ToString Then
                actToShow = vActivities(i)
            End If
        Next
        Return actToShow

errh:    Return Nothing
    End Function


    ''' <summary>
    ''' Builds the same template as ACTGetNewActivity but does not call Update. The caller must
    ''' commit it, or it is never saved. Any error returns Nothing.
    ''' </summary>
    Public Function ACTGetNewActivityTemplate(ByVal Contact As Act.Framework.Contacts.Contact,
                                      ByVal StartDateTime As Date,
                                      ByVal EndDateTime As Date,
                                      ByVal ActivityType As Act.Framework.Activities.ActivityType,
                                      ByVal Regarding As String,
                                      ByVal IsTimeless As Boolean,
                                      ByVal IsAlarmed As Boolean,
                                      ByVal AlarmLeadMinutes As Integer,
                                      ByVal Details As String) As Act.Framework.Activities.ActivityTemplate

        On Error GoTo errh

        Dim actTemplate As Act.Framework.Activities.ActivityTemplate = ACTFM.Activities.CreateActivity()

        actTemplate.ActivityContacts.Add(Contact)
        actTemplate.Regarding = GStr(Regarding)
        actTemplate.OccurTime = StartDateTime
        actTemplate.OccurEndTime = EndDateTime
        actTemplate.Type = ActivityType
        actTemplate.IsTimeless = IsTimeless

        If IsAlarmed Then
            actTemplate.IsAlarmed = True
            actTemplate.LeadMinutes = AlarmLeadMinutes
        End If

        actTemplate.Details = Details

        Return actTemplate
errh:    Return Nothing

    End Function


    ''' <summary>
    ''' Creates an activity for a list of contacts, with privacy, priority, location, colour,
    ''' optional company, group and opportunity links, and an optional attachment written from raw
    ''' bytes. It returns True when saved, or shows the error and returns False.
    ''' </summary>
    Public Function ACTCreateActivity(ByVal Contacts As Act.Framework.Contacts.ContactList,
                                      ByVal StartDateTime As Date,
                                      ByVal EndDateTime As Date,
                                      ByVal ActivityType As ActivityType,
                                      ByVal Regarding As String,
                                      Optional ByVal IsTimeless As Boolean = False,
                                      Optional ByVal IsAlarmed As Boolean = False,
                                      Optional ByVal AlarmLeadMinutes As Integer = 0,
                                      Optional ByVal Details As String = "",
                                      Optional ByVal IsPrivate As Boolean = False,
                                      Optional ByVal Priority As String = "Low",
                                      Optional ByVal Location As String = "",
                                      Optional ByVal RecordManager As String = "",
                                      Optional ByVal FileBytes() As Byte = Nothing,
                                      Optional ByVal FileName As String = "",
                                      Optional ByVal Color As System.Drawing.Color = Nothing,
                                      Optional ByVal ComList As Act.Framework.Companies.CompanyList = Nothing,
                                      Optional ByVal GList As Act.Framework.Groups.GroupList = Nothing,
                                      Optional ByVal OList As Act.Framework.Opportunities.OpportunityList = Nothing) As Boolean

        Dim thisActivity As ActivityTemplate
        Dim thisContact As Act.Framework.Contacts.Contact
        Dim recordUser As Act.Framework.Users.User
        Dim i As Integer
        Dim iIndexPeriod As Integer
        Dim sExt As String
        Dim sFile As String
        Dim sAttFileName As String

        Try
            ' An omitted Color equals the default Color value and is replaced with black, since
            ' Color cannot take a non-constant default.
            If Color = Nothing Then Color = System.Drawing.Color.Black

            '** get record manager (current user)
            recordUser = ACTFM.CurrentUser
            ' Here the record manager is matched only by display name, case-insensitively, and
            ' falls back to the current user. Its ID goes straight into CreateActivity, with no
            ' delegate check.
            If RecordManager <> "" Then
                For i = 0 To ACTFM.Users.Users.Length - 1
                    If ACTFM.Users.Users(i).DisplayName.ToUpper = RecordManager.ToUpper Then
                        recordUser = ACTFM.Users.Users(i)
                        Exit For
                    End If
                Next
            End If

            '** create activity
            thisActivity = ACTFM.Activities.CreateActivity(ActivityType, StartDateTime, EndDateTime, recordUser.ID)

            '** add contacts with rollup
            For Each thisContact In Contacts
                ' Contacts must not be Nothing here; a Nothing list throws and lands in the Catch
                ' that returns False.
                thisActivity.ActivityContacts.Add(thisContact)
            Next

            thisActivity.Regarding = GStr(Regarding)
            thisActivity.OccurTime = StartDateTime
            thisActivity.OccurEndTime = EndDateTime
            thisActivity.Type = ActivityType
            thisActivity.IsTimeless = IsTimeless
            thisActivity.IsPrivate = IsPrivate
            ' The priority is resolved from its name string as given, default "Low", rather than
            ' through StandardActivityPriority.
            thisActivity.Priority = ACTFM.Activities.GetActivityPriority(Priority)
            thisActivity.Location = Location

            If IsAlarmed Then
                thisActivity.IsAlarmed = True
                thisActivity.LeadMinutes = AlarmLeadMinutes
            End If

            thisActivity.Details = Details
            thisActivity.BannerColor = Color


            '** add file attachment
            If Not FileBytes Is Nothing Then
                ' The name is stripped of : * ? " < > | and /, e.g. "a/b:c.txt" becomes "abc.txt".
                ' Doubled backslashes are then collapsed so the join with the temp path has one
                ' separator.
                sFile = (System.IO.Path.GetTempPath & "\" & FileName.ToString.Replace(":", "").Replace("*", "").Replace("?", "").Replace("""", "").Replace("<", "").Replace(">", "").Replace("|", "").Replace("/", "")).Replace("\\", "\")

                ' The extension is split off with its dot, e.g. "report.docx" splits into
                ' "<temp>\report" and ".docx".
                sExt = System.IO.Path.GetExtension(sFile)
                ' sAttFileName is fixed from the first candidate, so numbered suffixes replace
                ' each other rather than pile up.
                sAttFileName = Mid(sFile, 1, Len(sFile) - Len(sExt))

                iIndexPeriod = 0
                ' An existing file is never overwritten. "report.docx" is tried first, then
                ' "report - 1.docx", "report - 2.docx" and so on, up to 100000 attempts.
                Do While System.IO.File.Exists(sFile) And iIndexPeriod < 100000
                    iIndexPeriod += 1
                    sFile = sAttFileName & " - " & iIndexPeriod & sExt
                Loop

                System.IO.File.WriteAllBytes(sFile, FileBytes)
                ' The attachment is made from the temp copy, as a file rather than a link to it,
                ' and is shown under the original FileName.
                Dim att As Act.Framework.SupplementalFiles.Attachment = ACTFM.SupplementalFileManager.CreateAttachment(Act.Framework.SupplementalFiles.AttachmentMate.File, sFile, FileName, False)
                thisActivity.Attachment = att
            End If

            If Not ComList Is Nothing Then
                If ComList.Count > 0 Then thisActivity.SetCompanies(ComList)
            End If
            If Not GList Is Nothing Then
                If GList.Count > 0 Then thisActivity.SetGroups(GList)
            End If
            Try
                If Not OList Is Nothing Then
                    ' The call is late-bound through Object, so this compiles without
                    ' SetOpportunities on the type. Any failure is swallowed and the activity is
                    ' still saved.
                    If OList.Count > 0 Then CType(thisActivity, Object).SetOpportunities(OList)
                End If
            Catch ex As Exception
                'ACT6 doesn't support SetOpportunities
            End Try


            thisActivity.Update()

            Return True

        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ControlChars.CrLf & ex.StackTrace)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Like the list overload, but companies, groups and opportunities are positional, there is no
    ''' attachment, and Color is an ARGB integer.
    ''' </summary>
    Public Function ACTCreateActivity(ByVal Contacts As Act.Framework.Contacts.ContactList,
                                      ByVal Companies As Act.Framework.Companies.CompanyList,
                                      ByVal Groups As Act.Framework.Groups.GroupList,
                                      ByVal Opps As Act.Framework.Opportunities.OpportunityList,
                                      ByVal StartDateTime As Date,
                                      ByVal EndDateTime As Date,
                                      ByVal ActivityType As Act.Framework.Activities.ActivityType,
                                      ByVal Regarding As String,
                                      Optional ByVal IsTimeless As Boolean = False,
                                      Optional ByVal IsAlarmed As Boolean = False,
                                      Optional ByVal AlarmLeadMinutes As Integer = 0,
                                      Optional ByVal Details As String = "",
                                      Optional ByVal IsPrivate As Boolean = False,
                                      Optional ByVal Priority As String = "Low",
                                      Optional ByVal Location As String = "",
                                      Optional ByVal RecordManager As String = "",
                                      Optional ByVal Color As Integer = -16777216) As Boolean

        Try

            Dim thisActivity As Act.Framework.Activities.ActivityTemplate
            Dim recordUser As Act.Framework.Users.User
            Dim i As Integer

            '** get record manager (current user)
            recordUser = ACTFM.CurrentUser
            ' Display-name match only, case-insensitive; the current user is kept if nothing
            ' matches.
            If RecordManager <> "" Then
                For i = 0 To ACTFM.Users.Users.Length - 1
                    If ACTFM.Users.Users(i).DisplayName.ToUpper = RecordManager.ToUpper Then
                        recordUser = ACTFM.Users.Users(i)
                        Exit For
                    End If
                Next
            End If
            '** create activity
            thisActivity = ACTFM.Activities.CreateActivity(ActivityType, StartDateTime, EndDateTime, recordUser.ID)
            '** add contacts with rollup
            If Not Contacts Is Nothing Then
                For Each thisContact As Act.Framework.Contacts.Contact In Contacts
                    thisActivity.ActivityContacts.Add(thisContact)
                Next
            End If

            ' An activity left without contacts gets the current user's own record. If that lookup
            ' fails, the activity is saved with no contacts.
            If thisActivity.ActivityContacts.Count = 0 Then
                Try
                    thisActivity.ActivityContacts.Add(ACTFM.Contacts.GetContactsByID(Nothing, {ACTFM.CurrentUser.MyRecord})(0))
                Catch ex As Exception
                End Try
            End If

            thisActivity.Regarding = GStr(Regarding)
            thisActivity.OccurTime = StartDateTime
            thisActivity.OccurEndTime = EndDateTime
            thisActivity.Type = ActivityType
            thisActivity.IsTimeless = IsTimeless
            thisActivity.IsPrivate = IsPrivate
            thisActivity.Priority = ACTFM.Activities.GetActivityPriority(Priority)
            thisActivity.Location = Location

            If IsAlarmed Then
                thisActivity.IsAlarmed = True
                thisActivity.LeadMinutes = AlarmLeadMinutes
            End If

            thisActivity.Details = Details

            If Not Companies Is Nothing Then
                If Companies.Count > 0 Then
                    thisActivity.SetCompanies(Companies)
                End If
            End If
            If Not Groups Is Nothing Then
                If Groups.Count > 0 Then
                    thisActivity.SetGroups(Groups)
                End If
            End If
            Try
                If Not Opps Is Nothing Then
                    ' Late-bound for the same reason as in the list overload; errors here do not
                    ' stop the save.
                    If Opps.Count > 0 Then CType(thisActivity, Object).SetOpportunities(Opps)
                End If
            Catch ex As Exception
                'ACT6 doesn't support SetOpportunities
            End Try
            Try
                ' A bad colour is ignored so it cannot block the save.
                thisActivity.BannerColor = System.Drawing.Color.FromArgb(Color)
            Catch ex As Exception
            End Try

            thisActivity.Update()

            Return True

        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ControlChars.CrLf & ex.StackTrace)
            Dim s As String = ""
            s &= "Contacts is Nothing: " & (Contacts Is Nothing) & ControlChars.CrLf
            s &= "Companies is Nothing: " & (Companies Is Nothing) & ControlChars.CrLf
            s &= "Groups is Nothing: " & (Groups Is Nothing) & ControlChars.CrLf
            s &= "Opps is Nothing: " & (Opps Is Nothing) & ControlChars.CrLf
            s &= "StartDateTime is Nothing: " & (StartDateTime = Nothing) & ControlChars.CrLf
            s &= "EndDateTime is Nothing: " & (EndDateTime = Nothing) & ControlChars.CrLf
            s &= "ActivityType is Nothing: " & (ActivityType Is Nothing) & ControlChars.CrLf
            s &= "Regarding is Nothing: " & (Regarding Is Nothing) & ControlChars.CrLf
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Creates and saves an activity for a contact list and hands it to a named user through that
    ''' user's calendar delegate grant. Any error returns False, with no message.
    ''' </summary>
    Public Function ACTCreateActivityWithUser(ByVal Contacts As Act.Framework.Contacts.ContactList,
                                      ByVal StartDateTime As Date,
                                      ByVal EndDateTime As Date,
                                      ByVal ActivityType As ActivityType,
                                      ByVal Regarding As String,
                                      Optional ByVal IsTimeless As Boolean = False,
                                      Optional ByVal IsAlarmed As Boolean = False,
                                      Optional ByVal AlarmLeadMinutes As Integer = 0,
                                      Optional ByVal Details As String = "",
                                      Optional ByVal RecordManager As String = "",
                                      Optional ByVal Priority As String = "Medium",
                                      Optional ByVal Color As Integer = -16777216) As Boolean

        ' Every error, including a Nothing Contacts list, jumps to errh and returns False.
        On Error GoTo errh
        Dim delegator As Act.Framework.CalendarDelegates.CalendarDelegateGrantor
        Dim chosenUser As User
        ' The template is built with the parameterless CreateActivity first; the organizer and
        ' record manager are applied afterwards.
        Dim actTemplate As ActivityTemplate = ACTFM.Activities.CreateActivity()

        For Each c As Act.Framework.Contacts.Contact In Contacts
            actTemplate.ActivityContacts.Add(c)
        Next

        actTemplate.Regarding = GStr(Regarding)
        actTemplate.OccurTime = StartDateTime
        actTemplate.OccurEndTime = EndDateTime
        actTemplate.Type = ActivityType
        actTemplate.IsTimeless = IsTimeless

        If IsAlarmed Then
            actTemplate.IsAlarmed = True
            actTemplate.LeadMinutes = AlarmLeadMinutes
        End If

        If MyUsers Is Nothing Then MyUsers = ACTFM.Users.Users
        For Each chosenUser In MyUsers
            ' This match is exact and case-sensitive on display name, unlike the other creators.
            If chosenUser.DisplayName = RecordManager Then
                delegator = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(chosenUser.MyRecord)
                Exit For
            End If
        Next
        ' The matched user organizes and manages the activity; with no match the current user does.
        If Not delegator Is Nothing Then
            actTemplate.Organizer = delegator
            actTemplate.SetRecordManagerID(chosenUser.ID)
        End If

        actTemplate.Details = Details

        ' Unrecognised priority names leave the template's default priority.
        Select Case Priority.ToUpper
            Case "LOW"
                actTemplate.Priority = ACTFM.Activities.GetActivityPriority(StandardActivityPriority.Low)
            Case "MEDIUM"
                actTemplate.Priority = ACTFM.Activities.GetActivityPriority(StandardActivityPriority.Medium)
            Case "HIGH"
                actTemplate.Priority = ACTFM.Activities.GetActivityPriority(StandardActivityPriority.High)
        End Select

        actTemplate.BannerColor = System.Drawing.Color.FromArgb(Color)

        actTemplate.Update()
        Return True

' Reached only through On Error; the normal path returns True above.
errh:    Return False
    End Function

End Module
