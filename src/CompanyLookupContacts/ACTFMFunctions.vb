' Creates Act! notes and history records through the shared ACTFM framework object, and reports
' the outcome as a flag instead of throwing. Each routine asks the framework's note or history
' manager for a new record, then sets its links to contacts, companies, groups or opportunities,
' its record manager or its privacy, and finally calls Update to save it. Any failure is swallowed
' by On Error or Try/Catch and becomes False, or an empty Guid for the ID-returning variant. The
' attachment overload's shortcut branch uses the shell held in wsh, so StartShell must run before
' that branch is reached.
Imports System.IO
Imports System.Web
Imports System.Windows.Forms
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Histories
Imports Act.Framework.Opportunities
Imports Act.Framework.Companies
Imports Act.Shared
Imports RallaNix
Imports COMPANYREGISTRATIONLib
Imports MetadataRegistrationLib
Imports Act.Framework.Notes
Imports Act.Framework.SupplementalFiles
Imports Act.Shared.Collections
Imports Act.UI
Imports Act.UI.Core
Imports Act.UI.Core.CommandBars
Imports System.Drawing

Partial Module ACTFMFunctions
	''' <summary>
	''' Late-bound shell object, Nothing until StartShell runs; only the shortcut branch of the
	''' attachment overload uses it.
	''' </summary>
	Private wsh As Object

	''' <summary>
	''' Sets wsh to the Windows Script Host shell, once the plug-in has started.
	''' </summary>
	Friend Sub StartShell()
		' The Nothing guard means repeated calls keep the first shell and create no new one.
		If wsh Is Nothing Then wsh = CreateObject("WScript.Shell")
	End Sub
#Region "HistoryFunctions"

#Region "CreateNoteFunctions"
	''' <summary>
	''' Creates a File-type note from the opportunity's contacts, then reassigns it to the
	''' opportunity and clears the contact list before saving.
	''' </summary>
	Public Function ACTCreateNote(ByVal Opportunity As Opportunity, ByVal NoteDateTime As DateTime, ByVal NoteText As String, Optional ByVal AttachmentFilePath As String = "", Optional ByVal AttachmentFileDisplayName As String = "", Optional ByVal PrivateNote As Boolean = False) As Boolean
		On Error GoTo ErrorHandler

		' Both strings must be non-empty to attach a file; for example, a path with an empty
		' display name falls to the plain branch and the note is saved without an attachment.
		If AttachmentFilePath <> "" And AttachmentFileDisplayName <> "" Then
			Dim att As Attachment = ACTFM.SupplementalFileManager.CreateAttachment(AttachmentMate.Undefined, AttachmentFilePath, AttachmentFileDisplayName)
			Dim nt As NoteType = New NoteType(SystemNoteType.File)
			Dim cm As ContactManager = ACTFM.Contacts

			Dim note As Note = ACTFM.Notes.CreateNote(nt, NoteText, NoteDateTime, PrivateNote, Opportunity.GetContacts(Nothing), att)
			note.OpportunityList = ACTFM.Opportunities.GetOpportunityAsOpportunityList(Opportunity)
			note.ContactList = Nothing
			note.Update()
			note = Nothing
			Return True
		Else
			Dim nt As NoteType = New NoteType(SystemNoteType.File)
			Dim note As Note = ACTFM.Notes.CreateNote(nt, NoteText, NoteDateTime, PrivateNote, Opportunity.GetContacts(Nothing))
			note.OpportunityList = ACTFM.Opportunities.GetOpportunityAsOpportunityList(Opportunity)
			note.ContactList = Nothing
			note.Update()
			note = Nothing
			Return True
		End If
' Any runtime error above lands here and returns False, including a Nothing Opportunity, which
' fails on GetContacts.
ErrorHandler:
		Return False
	End Function

#End Region

#Region "CreateHistoryFunctions"
	Public Function ACTCreateHistory(ByVal Contact As Contact, ByVal HistoryType As HistoryType, ByVal Regarding As String, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String) As Boolean
		On Error GoTo ErrorHandler
		' Nothing is stored until Update; a failure in either call skips the True return and falls
		' into the handler.
		Dim h As History = ACTFM.Histories.CreateHistory(Contact, Guid.Empty, HistoryType, False, StartDateTime, EndDateTime, Regarding, Details)
		h.Update()
		h = Nothing
		Return True    'If we make it here. report success
ErrorHandler:
		Return False    'If we make it here, there was an error.
	End Function
	''' <summary>
	''' Wraps the single group in a group list and records the current user's ID on the new history.
	''' </summary>
	Public Function ACTCreateHistory(ByVal Group As Group, ByVal HistoryType As HistoryType, ByVal Regarding As String, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String) As Boolean
		On Error GoTo ErrorHandler
		Dim h As History = ACTFM.Histories.CreateHistory( _
			ACTFM.Groups.GetGroupAsGroupList(Group), Nothing, HistoryType, _
			False, StartDateTime, EndDateTime, _
			Regarding, Details, Nothing, ACTFM.CurrentUser.ID)
		h.Update()
		h = Nothing
		Return True    'If we make it here. report success
ErrorHandler:
		Return False    'If we make it here, there was an error.
	End Function
	''' <summary>
	''' Company and group lists are applied only when they are non-null and hold at least one item;
	''' an empty list leaves what CreateHistory set.
	''' </summary>
	Public Function ACTCreateHistory(ByVal Contacts As ContactList, ByVal HistoryType As HistoryType, ByVal Regarding As String, _
								  ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, Optional ByVal ComList As CompanyList = Nothing, Optional ByVal GList As GroupList = Nothing) As Boolean
		Try
			Dim h As History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, _
																  False, StartDateTime, EndDateTime, _
																  Regarding, Details)
			If Not ComList Is Nothing Then
				If ComList.Count > 0 Then
					h.CompanyList = ComList
				End If
			End If
			If Not GList Is Nothing Then
				If GList.Count > 0 Then
					h.GroupList = GList
				End If
			End If
			h.Update()
			h = Nothing
			Return True    'If we make it here. report success
		Catch ex As Exception
			Return False    'If we make it here, there was an error.
		End Try
	End Function
	''' <summary>
	''' Tries the overload that takes every list at once; if it throws, the exception is discarded,
	''' h stays Nothing and the contact-based fallback below builds the record.
	''' </summary>
	Public Function ACTCreateHistory(ByVal Contacts As ContactList, ByVal HistoryType As HistoryType, ByVal Regarding As String, _
								  ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, _
								  ByVal ComList As CompanyList, ByVal GList As GroupList, ByVal OList As OpportunityList) As Boolean

		Dim h As History
		Try
			h = Nothing
			Try
				h = ACTFM.Histories.CreateHistory(Contacts, GList, ComList, OList, Guid.Empty, HistoryType, _
								 False, StartDateTime, EndDateTime, _
								 Regarding, Details, Nothing, ACTFM.CurrentUser.ID, ACTFM.CurrentUser.ID)
			Catch ex As Exception
			End Try
			' Fallback path: create from contacts only, then attach each non-empty list
			' separately.
			If h Is Nothing Then
				'---Contact History
				If Not Contacts Is Nothing Then
					h = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, _
																   False, StartDateTime, EndDateTime, _
																   Regarding, Details)
				Else
					' With no contacts given, the history is tied to the current user's own
					' contact record, found through MyRecord.
					Contacts = ACTFM.Contacts.GetContactsByID(Nothing, New System.Guid() {ACTFM.CurrentUser.MyRecord})
					h = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, _
																				False, StartDateTime, EndDateTime, _
																				Regarding, Details)
				End If
				If Not ComList Is Nothing Then
					If ComList.Count > 0 Then
						h.CompanyList = ComList
					End If
				End If
				If Not GList Is Nothing Then
					If GList.Count > 0 Then
						h.GroupList = GList
					End If
				End If
				If Not OList Is Nothing Then
					If OList.Count > 0 Then
						h.OpportunityList = OList
					End If
				End If
			End If

			' Both paths meet here; a failure in the fallback or in Update is caught by the outer
			' Try and returns False.
			h.Update()
			h = Nothing
			Return True    'If we make it here. report success
		Catch ex As Exception
			Return False    'If we make it here, there was an error.
		End Try
	End Function
	''' <summary>
	''' Same as the list overload above, but returns the saved record's ID.
	''' </summary>
	Public Function ACTCreateHistoryReturnID(ByVal Contacts As ContactList, ByVal HistoryType As HistoryType, ByVal Regarding As String, _
								  ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, Optional ByVal ComList As CompanyList = Nothing, Optional ByVal GList As GroupList = Nothing) As System.Guid
		Try
			Dim h As History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, _
																  False, StartDateTime, EndDateTime, _
																  Regarding, Details)
			If Not ComList Is Nothing Then
				If ComList.Count > 0 Then
					h.CompanyList = ComList
				End If
			End If
			If Not GList Is Nothing Then
				If GList.Count > 0 Then
					h.GroupList = GList
				End If
			End If
			h.Update()
			' The ID is read after Update; if anything throws, the function ends with no Return
			' and yields the Guid default, Guid.Empty.
			Return h.ID
		Catch ex As Exception
			'---Return a blank guid
		End Try
	End Function
	Public Function ACTCreateHistory(ByVal Contacts As ContactList, ByVal HistoryType As HistoryType, ByVal Regarding As String, _
								  ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, _
								  ByVal RecordManagerID As Guid) As Boolean
		Try
			Dim h As History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, _
																  False, StartDateTime, EndDateTime, _
																  Regarding, Details)
			' The record manager is set on the created history before it is saved.
			h.ManageUserID = RecordManagerID
			h.Update()
			h = Nothing
			Return True    'If we make it here. report success
		Catch
		End Try
		' Reached only when the Try body throws, because success returns from inside it.
		Return False    'If we make it here, there was an error.
	End Function
	Public Function ACTCreateHistory(ByVal Contacts As ContactList, ByVal HistoryType As HistoryType, ByVal Regarding As String, _
								  ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, _
								  ByVal RecordManagerID As Guid, ByVal IsPrivate As Boolean) As Boolean
		Try
			Dim h As History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, _
																  False, StartDateTime, EndDateTime, _
																  Regarding, Details)
			h.ManageUserID = RecordManagerID
			' The history is created as non-private and switched to the requested privacy before
			' Update.
			h.IsPrivate = IsPrivate
			h.Update()
			h = Nothing
			Return True    'If we make it here. report success
		Catch
		End Try
		Return False    'If we make it here, there was an error.
	End Function
	Public Function ACTCreateHistory(ByVal Contacts As ContactList, ByVal HistoryType As HistoryType, ByVal Regarding As String, _
								  ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, _
								  ByVal RecordManagerID As Guid, ByVal IsPrivate As Boolean, ByVal CompanyList As CompanyList) As Boolean
		On Error GoTo ErrorHandler
		Dim h As History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, _
															  False, StartDateTime, EndDateTime, _
															  Regarding, Details)
		h.ManageUserID = RecordManagerID
		h.IsPrivate = IsPrivate
		' Assigned without a null or count check, unlike the optional-list overloads.
		h.CompanyList = CompanyList
		h.Update()
		h = Nothing
		Return True    'If we make it here. report success
ErrorHandler:
		Return False    'If we make it here, there was an error.
	End Function
	Public Function ACTCreateHistory(ByVal Contacts As ContactList, ByVal HistoryType As HistoryType, ByVal Regarding As String, _
								  ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, _
								  ByVal RecordManagerID As Guid, ByVal IsPrivate As Boolean, ByVal GroupList As GroupList) As Boolean
		On Error GoTo ErrorHandler
		Dim h As History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, _
															  False, StartDateTime, EndDateTime, _
															  Regarding, Details)
		h.ManageUserID = RecordManagerID
		h.IsPrivate = IsPrivate
		' Assigned without a null or count check, just as CompanyList is in the overload above.
		h.GroupList = GroupList
		h.Update()
		h = Nothing
		Return True    'If we make it here. report success
ErrorHandler:
		Return False    'If we make it here, there was an error.
	End Function
	Public Function ACTCreateHistory(ByVal Contacts As ContactList, ByVal HistoryType As HistoryType, ByVal Regarding As String, _
								  ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal Details As String, _
								  ByVal RecordManagerID As Guid, ByVal IsPrivate As Boolean, _
								  ByVal GroupList As GroupList, ByVal CompanyList As CompanyList, _
								  ByVal AttachmentPath As String, ByVal AttachmentExists As Boolean) As Boolean
		Dim a As Attachment = Nothing
		Try
			Dim s As String = ""
			Dim wshShortcut As Object
			' An empty path means no attachment and a stays Nothing; a Nothing path throws here
			' and the catch returns False.
			If AttachmentPath.Length > 0 Then
				' When the file exists, it is attached directly, and its bare file name becomes
				' the display name.
				If AttachmentExists Then
					a = ACTFM.SupplementalFileManager.CreateAttachment(AttachmentMate.FilePath, _
																	 AttachmentPath, _
																	 General.JustTheFilename(AttachmentPath))
				Else
					' When the file is missing, a Windows shortcut pointing at the path is built
					' in the temp folder and the shortcut is attached instead.
					wshShortcut = Nothing
					' Builds a temp .lnk named after the missing file, with its extension changed
					' to "lnk". GetTempPath already ends in a separator, so this join
					' yields a doubled backslash that the next line collapses.
					s = Path.GetTempPath & "\" & Path.ChangeExtension(General.JustTheFilename(AttachmentPath), "lnk")
					s = s.Replace("\\", "\")
					' If the temp folder is a UNC path, the Replace above also collapses its
					' leading "\\"; for example, "\\srv\tmp\x.lnk" becomes "\srv\tmp\x.lnk", and
					' this step restores "\\srv\tmp\x.lnk".
					If Mid(s, 1, 1) = "\" Then
						s = "\" & s
					End If
					' wsh must already be set by StartShell; a call on Nothing throws and the
					' function returns False.
					wshShortcut = wsh.CreateShortcut(s)
					' Environment variables in the stored path are expanded for the shortcut
					' target and working folder.
					wshShortcut.TargetPath = wsh.ExpandEnvironmentStrings(AttachmentPath)
					wshShortcut.WorkingDirectory = wsh.ExpandEnvironmentStrings(General.JustTheFolder(AttachmentPath))
					wshShortcut.WindowStyle = 4
					wshShortcut.Save()
					a = ACTFM.SupplementalFileManager.CreateAttachment(AttachmentMate.FilePath, _
																	 s, _
																	 General.JustTheFilename(s))
				End If
			End If
			' Here privacy is passed at creation, and the attachment may be Nothing.
			Dim h As History = ACTFM.Histories.CreateHistory(Contacts, Guid.Empty, HistoryType, _
										  IsPrivate, StartDateTime, EndDateTime, _
										  Regarding, Details, a)

			h.ManageUserID = RecordManagerID
			' Group and company lists are applied when non-null, even if empty.
			If Not GroupList Is Nothing Then
				h.GroupList = GroupList
			End If
			If Not CompanyList Is Nothing Then
				h.CompanyList = CompanyList
			End If
			h.Update()
			h = Nothing
			Try
				' s stays "" when no shortcut was made, so the length check skips deletion; the
				' shortcut is removed only after Update has saved the history.
				If s.Length > 3 Then
					If File.Exists(s) Then
						File.Delete(s)
					End If
				End If
			Catch ex As Exception
			End Try

			Return True    'If we make it here. report success
		Catch ex As Exception
			Return False    'If we make it here, there was an error.
		End Try
	End Function
#End Region

#End Region

End Module
