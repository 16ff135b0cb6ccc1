' Builds and saves one calendar activity from loose inputs: contacts, companies, groups,
' opportunities, times, type, priority, users named as text or passed as objects, and an optional
' file attachment. All values are first set on a template from ACTFM.Activities.CreateActivity,
' and nothing is stored until the Update call near the end. Text names for the scheduled-for user
' and the record manager are resolved against the user list. The results decide the organizer, the
' record manager and extra attendees. Any exception in the whole routine is shown in a message box
' and turned into a False return, so callers only see success or failure.
Imports Act.Framework
Imports Act.Framework.Activities
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Companies
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Opportunities
Imports Act.Framework.Users
Imports Act.Framework.SupplementalFiles

Partial Module ACTFMFunctions

#Region "Create Activity"

    Public Function ACTCreateActivity(ByVal Contacts As ContactList, _
        ByVal Companies As CompanyList, _
            ByVal Groups As GroupList, _
                ByVal StartDateTime As Date, _
                    ByVal EndDateTime As Date, _
                        ByVal ActivityType As ActivityType, _
                            ByVal Regarding As String, _
                                Optional ByVal IsTimeless As Boolean = False, _
                                Optional ByVal IsAlarmed As Boolean = False, _
                                Optional ByVal AlarmLeadMinutes As Integer = 0, _
                                Optional ByVal Details As String = "", _
                                Optional ByVal RecordManager As String = "", _
                                Optional ByVal ScheduledFor As String = "", _
                                Optional ByVal IsPrivate As Boolean = False, _
                                Optional ByVal Location As String = "", _
                                Optional ByVal Priority As String = "Low", _
                                Optional ByVal ScheduledForUser As User = Nothing, _
                                Optional ByVal RecordManagerUser As User = Nothing, _
                                Optional ByVal Opps As OpportunityList = Nothing, _
                                Optional ByVal AttachmentPath As String = "") As Boolean
        Try

            Dim act As ActivityTemplate = ACTFM.Activities.CreateActivity()


            '===================================================================================
            ' attachments
            '===================================================================================

            Dim attachment As Attachment = Nothing

            Dim newaltLnk As String = ""

            ' An empty AttachmentPath skips attachments entirely. A path that exists is attached
            ' as it is. Any other path gets a shortcut file in the temp folder that points at it,
            ' and the shortcut is attached instead.
            If AttachmentPath.Length > 0 Then
                If System.IO.File.Exists(AttachmentPath) Then
                    attachment = ACTFM.SupplementalFileManager.CreateAttachment(AttachmentMate.File, AttachmentPath, General.JustTheFilename(AttachmentPath), False)
                Else
                    Dim oWSH As Object = Nothing
                    ' The name keeps the file's name with its extension changed to "lnk", so
                    ' "report.pdf" gives "report.lnk" and "minutes" gives "minutes.lnk".
                    ' GetTempPath already ends in a backslash, so the join yields a doubled one.
                    newaltLnk = System.IO.Path.GetTempPath() & "\" & System.IO.Path.ChangeExtension(General.JustTheFilename(AttachmentPath), "lnk")
                    ' Collapsing doubled backslashes also collapses a leading UNC prefix, so
                    ' "\\srv\tmp\x.lnk" becomes "\srv\tmp\x.lnk". The check below restores it to
                    ' "\\srv\tmp\x.lnk".
                    newaltLnk = newaltLnk.Replace("\\", "\")
                    If Mid(newaltLnk, 1, 1) = "\" Then
                        newaltLnk = "\" & newaltLnk
                    End If
                    oWSH = wsh.CreateShortcut(newaltLnk)
                    ' Target and working folder are expanded here. A path holding environment
                    ' variables can therefore fail File.Exists above, since that check takes the
                    ' text literally, yet still resolve in the shortcut.
                    oWSH.TargetPath = wsh.ExpandEnvironmentStrings(AttachmentPath)
                    oWSH.WorkingDirectory = wsh.ExpandEnvironmentStrings(General.JustTheFolder(AttachmentPath))
                    oWSH.WindowStyle = 4 '7 = the thing does not came to the front, 4 = it does
                    oWSH.Save()
                    attachment = ACTFM.SupplementalFileManager.CreateAttachment(AttachmentMate.File, newaltLnk, General.JustTheFilename(newaltLnk), False)
                End If

                ' If attachment creation returned Nothing, the template keeps whatever attachment
                ' it already had.
                If attachment IsNot Nothing Then
                    act.Attachment = attachment
                End If

            End If

            '===================================================================================

            ' Get the contact
            Dim theContact As Contact = Nothing

            ' Set the Regarding
            act.Regarding = General.GStr(Regarding)

            '  Setup start/ending/occurdate
            act.OccurTime = StartDateTime
            act.OccurEndTime = EndDateTime

            ' Set the activity type
            act.Type = ActivityType

            ' A Nothing ActivityType falls back to the standard Meeting type, so the activity is
            ' never saved without a type.
            If act.Type Is Nothing Then
                act.Type = ACTFM.Activities.GetActivityType(StandardActivityType.Meeting)
            End If

            act.IsTimeless = IsTimeless

            ' The lead time is applied only together with the alarm flag; with IsAlarmed False,
            ' AlarmLeadMinutes is ignored.
            If IsAlarmed Then
                act.IsAlarmed = True
                act.LeadMinutes = AlarmLeadMinutes
            End If

            ' Get the calendar grantors
            ' Grantor
            Dim scheduledForUserRecord As User = Nothing
            Dim boss As CalendarDelegateGrantor = Nothing
            Dim myself As CalendarDelegateGrantor = Nothing
            Dim ScheduledForUserName As String = ""

            ' A passed User object wins outright. Otherwise ScheduledFor is resolved from text,
            ' and any exception in a lookup only moves on to the next fallback.
            If ScheduledForUser Is Nothing Then
                Dim MyScheduledForUser As User = Nothing
                Try
                    MyScheduledForUser = ACTFM.Users.GetUser(ScheduledFor)
                    ScheduledForUserName = MyScheduledForUser.DisplayName
                Catch ex As Exception

                End Try

                Dim myScheduledForParts() As String = Nothing

                ' The first lookup tries the whole string. If that yields no name, the text is
                ' split on ";" (checked first) or else ",", and only the first part names the
                ' organizer. The order of attempts is: that part through Users.GetUser, then
                ' ACTGetUser, then the whole string again, and finally the current user. For
                ' example, "jsmith;Ann Lee" fails as a whole, so "jsmith" is tried next.
                If ScheduledForUserName.Length < 1 Then
                    If General.IsInStr(ScheduledFor, ";") Then
                        myScheduledForParts = ScheduledFor.Split(";"c)
                        ScheduledForUserName = myScheduledForParts(0)
                    ElseIf General.IsInStr(ScheduledFor, ",") Then
                        myScheduledForParts = ScheduledFor.Split(","c)
                        ScheduledForUserName = myScheduledForParts(0)
                    Else
                        ScheduledForUserName = ScheduledFor
                    End If

                    Try
                        MyScheduledForUser = ACTFM.Users.GetUser(ScheduledForUserName)
                        ScheduledForUserName = MyScheduledForUser.DisplayName
                    Catch ex As Exception
                        Try
                            MyScheduledForUser = ACTGetUser(ScheduledForUserName)
                            ScheduledForUserName = MyScheduledForUser.DisplayName
                        Catch exx As Exception
                            Try
                                MyScheduledForUser = ACTFM.Users.GetUser(ScheduledFor)
                                ScheduledForUserName = MyScheduledForUser.DisplayName
                            Catch exxx As Exception
                                MyScheduledForUser = ACTFM.CurrentUser
                                ScheduledForUserName = ACTFM.CurrentUser.DisplayName
                            End Try
                        End Try
                    End Try
                End If

                ScheduledFor = ScheduledForUserName

                ' if we have already decided that the scheduled for user is not the current user, they they might have requested more than one (not very smart IMHO) 
                ' person schedule for from one self.  If that case then run this code to so many ScheduleFors
                If Not myScheduledForParts Is Nothing AndAlso myScheduledForParts.Length > 1 Then
                    Dim allScheduledForContacts As New List(Of Contact)
                    For I As Integer = 1 To myScheduledForParts.Length - 1
                        Dim didWork As Boolean = False
                        ' Each part is compared, trimmed and case-insensitively, with every user's
                        ' logon, ID text and own contact's full name; the first matching user's
                        ' contact is taken. Each user's contact record is fetched before the
                        ' comparison.
                        For J As Integer = 0 To ACTFM.Users.Users.Length - 1
                            Dim theScheduledForContact As Contact = ACTFM.Contacts.GetContactsByID(Nothing, {ACTFM.Users.Users(J).MyRecord})(0)
                            If ACTFM.Users.Users(J).UserLogOn.Trim.ToUpper = myScheduledForParts(I).Trim.ToUpper _
                            Or ACTFM.Users.Users(J).ID.ToString.ToUpper = myScheduledForParts(I).Trim.ToUpper _
                            Or theScheduledForContact.FullName.Trim.ToUpper = myScheduledForParts(I).Trim.ToUpper Then
                                allScheduledForContacts.Add(theScheduledForContact)
                                didWork = True
                                Exit For
                            End If
                        Next

                        ' Parts that match no user are tried as a contact name, then as a Guid.
                        ' New Guid throws on non-Guid text, and an empty result throws on index 0;
                        ' both leave Nothing, and such a part is dropped without notice.
                        If Not didWork Then
                            Dim theScheduledForContact As Contact = ACTGetContact("Contact", myScheduledForParts(I).Trim)
                            If theScheduledForContact Is Nothing Then
                                Try
                                    theScheduledForContact = ACTFM.Contacts.GetContactsByID(Nothing, {New Guid(myScheduledForParts(I))})(0)
                                Catch ex As Exception
                                    theScheduledForContact = Nothing
                                End Try
                            End If
                            If Not theScheduledForContact Is Nothing Then
                                allScheduledForContacts.Add(theScheduledForContact)
                            End If
                        End If
                    Next

                    ' The contact list is rebuilt from IDs: the caller's contacts first, then the
                    ' resolved extra attendees. Because Contacts is ByVal, the caller's own
                    ' variable is not replaced.
                    Dim allStringIDs As New List(Of System.Guid)
                    If Not Contacts Is Nothing Then
                        For I As Integer = 0 To Contacts.Count - 1
                            allStringIDs.Add(Contacts(I).ID)
                        Next
                    End If
                    For I As Integer = 0 To allScheduledForContacts.Count - 1
                        allStringIDs.Add(allScheduledForContacts(I).ID)
                    Next
                    Contacts = ACTFM.Contacts.GetContactsByID(Nothing, allStringIDs.ToArray)
                End If
            Else
                ScheduledForUserName = ScheduledForUser.DisplayName
            End If

            ' Add a contact to the Activity.Contacts
            If Not Contacts Is Nothing Then
                For I As Integer = 0 To Contacts.Count - 1
                    act.ActivityContacts.Add((CType(Contacts(I), Contact)))
                Next
            End If

            ' Priority is looked up by its name, defaulting to "Low". When the lookup gives
            ' Nothing, the template's own priority is kept further down.
            Dim priorityRequested As ActivityPriority = ACTFM.Activities.GetActivityPriority(Priority)

            ' Assigning Nothing to a Guid gives Guid.Empty. The value is only used once a matching
            ' grantor has been found.
            Dim newCalMgrID As Guid = Nothing

            ' The user array is loaded once into the shared MyUsers and reused by later calls.
            If MyUsers Is Nothing Then
                MyUsers = ACTFM.Users.Users
            End If

            '==============================================
            If RecordManagerUser Is Nothing Then
                ' RecordManager text is matched, trimmed and case-insensitively, against display
                ' name or logon, and the first match wins. With no match, boss stays Nothing and
                ' no record manager is set.
                For I As Integer = 0 To MyUsers.Length - 1
                    If MyUsers(I).DisplayName.Trim.ToUpper = RecordManager.Trim.ToUpper _
                    Or MyUsers(I).UserLogOn.Trim.ToUpper = RecordManager.Trim.ToUpper Then
                        boss = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(MyUsers(I).ID)
                        newCalMgrID = MyUsers(I).ID
                        Exit For
                    End If
                Next
            Else
                ' A passed user is the record manager; the organizer is still the scheduled-for
                ' user found below.
                newCalMgrID = RecordManagerUser.ID
                boss = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(RecordManagerUser.ID)
            End If

            ' The organizer's grantor is found by the same display-name-or-logon match, using the
            ' resolved scheduled-for name. If nothing matches, the template's organizer is left as
            ' it is.
            For I As Integer = 0 To MyUsers.Length - 1
                If MyUsers(I).DisplayName.Trim.ToUpper = ScheduledForUserName.Trim.ToUpper _
                Or MyUsers(I).UserLogOn.Trim.ToUpper = ScheduledForUserName.Trim.ToUpper Then
                    myself = ACTFM.CalendarDelegates.GetCalendarDelegateGrantorByAccessorId(MyUsers(I).ID)
                    Exit For
                End If
            Next
            '==============================================

            If Not myself Is Nothing Then
                act.Organizer = myself
            End If

            If Not boss Is Nothing Then

                Dim didSucceed As Boolean = False
                Try
                    ' A failing SetRecordManagerID is swallowed, so the activity is still saved
                    ' without that change.
                    act.SetRecordManagerID(newCalMgrID)
                    didSucceed = True
                Catch ex As Exception

                End Try


            End If

            If Not priorityRequested Is Nothing Then
                act.Priority = priorityRequested
            End If

            act.Location = Location
            act.IsPrivate = IsPrivate

            If Not Groups Is Nothing Then
                act.SetGroups(Groups)
            End If

            If Not Companies Is Nothing Then
                act.SetCompanies(Companies)
            End If

            Try
                ' Failing to link opportunities is swallowed, so the rest of the activity is still
                ' saved.
                If Not Opps Is Nothing Then act.SetOpportunities(Opps)
            Catch ex As Exception

            End Try

            act.Details = Details

            '============================================================================
            ' Groups check
            Dim TotalNumberOfGroups As Integer = 0
            ' A Nothing Groups list throws on Count, and the catch leaves the total at 0. The
            ' company count below works the same way.
            Try
                TotalNumberOfGroups = Groups.Count
            Catch ex As Exception

            End Try
            '============================================================================

            '============================================================================
            ' Company Check
            Dim TotalNumberOfCompanies As Integer = 0
            Try
                TotalNumberOfCompanies = Companies.Count
            Catch ex As Exception

            End Try
            '============================================================================


            ' Handle reqards to the contact
            If act.ActivityContacts.Count = 0 Then
                If Not myself Is Nothing Then
                    act.ActivityContacts.Add(ACTFM.Contacts.GetContactsByID(Nothing, {myself.ContactId})(0))
                Else
                    act.ActivityContacts.Add(ACTFM.Contacts.GetContactsByID(Nothing, {ACTFM.CurrentUser.MyRecord})(0))
                End If
            End If

            ' save the activity
            act.Update()

            Return True

        Catch ex As Exception
            ' The message shows both the error text and the stack trace, and the False return
            ' tells the caller nothing was saved.
            MsgBox("Error creating an activity.  Error returned was " & ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            Return False
        End Try
    End Function

#End Region


End Module
