' Runs searches through the shared ACTFM object and returns contacts, groups, activities or
' histories. The email search turns a list of addresses into parallel criteria arrays (field
' names, values, joining operators, operators, parentheses) and passes them to ACTGetContacts. The
' group search builds Criteria objects from the same kind of arrays, and ACTGetGroupsXML fills
' those arrays from the rows of an XML table before calling the array overload of ACTGetGroups.
' The activity and history searches fetch more records than needed and then keep, in code, only
' those that overlap the StartDT–EndDT range. Depending on the function, errors are shown in a
' message box, turned into a Nothing result, rethrown, or left to reach the caller.
Imports Act.UI.Core
Imports Act.ComponentModel
Imports Act.Framework.MetaData
Imports Act.Framework.Lookups
Imports Act.Framework.Activities
Imports System.ComponentModel
Imports Act
Imports RallaNix
Imports Act.Framework.Contacts

Imports Act.Framework

Partial Module ACTFMFunctions


#Region "Group Lookup"

    ''' <summary>
    ''' Gets the secondary lookup fields for the contact entity
    ''' </summary>
    Public Function ACTGetSecondaryLookupFields() As CriteriaColumn()

        Dim lookupFields As CriteriaColumn()
        Dim lookupEntity As Act.Framework.MetaData.Entity


        ' Takes every lookup column of the CONTACT entity; the loop below keeps only those whose
        ' display name contains "Secondary" or "Any", in the order GetColumnsByEntity returned
        ' them.
        lookupEntity = ACTFM.SchemaMetaData.EntityByName("CONTACT")
        lookupFields = ACTFM.Lookups.GetColumnsByEntity(lookupEntity)

        Dim foundField As CriteriaColumn = Nothing

        Dim myListOfCriteria As New List(Of CriteriaColumn)
        Dim myColCtr As Integer

        For myColCtr = 0 To lookupFields.Length - 1
            ' Or does not short-circuit, so both IsInStr calls run for every column; a column that
            ' matches both words is still added only once.
            If General.IsInStr(lookupFields(myColCtr).DisplayName, "Secondary") Or General.IsInStr(lookupFields(myColCtr).DisplayName, "Any") Then

                myListOfCriteria.Add(lookupFields(myColCtr))

            End If
        Next

        Return myListOfCriteria.ToArray

    End Function

#End Region



    ''' <summary>
    ''' Returns the contacts in which any email field equals any of the given addresses, using one
    ''' EqualTo criterion per field per address, all joined by Or. With IncludeSecondary, one more
    ''' criterion per address is added against the first secondary lookup column of type Email.
    ''' </summary>
    Public Function ACTGetContactsByEmail(ByVal EmailAddresses As ArrayList, ByVal ReturnList As Boolean, ByVal IncludeUsers As Boolean, ByVal IncludeSecondary As Boolean)
        ' A Nothing list is treated like an empty one, which the next check turns into an empty
        ' contact list.
        If EmailAddresses Is Nothing Then
            EmailAddresses = New ArrayList
        End If
        ' No addresses match no contacts.
        If EmailAddresses.Count = 0 Then Return ACTFM.Contacts.GetContactsByID(Nothing, New Guid() {})

        Try
            Dim TotalColumns As Integer

            Dim EmailFields As ArrayList = ACTGetEmailFieldsForEntity(CompanyLookupContacts.ACTFMFunctions.EntityType.Contact)

            ' TotalColumns is the last array index, not a count: with 2 email fields and 3
            ' addresses it is 2*3-1 = 5, giving six slots. IncludeSecondary adds one slot per
            ' address, making it 8.
            TotalColumns = EmailFields.Count * EmailAddresses.Count - 1
            If IncludeSecondary = True Then
                TotalColumns = TotalColumns + EmailAddresses.Count
            End If

            Dim Fields As New List(Of String)

            Dim Values As New List(Of String)


            ' VB array bounds are upper indexes, so each array holds TotalColumns + 1 entries, one
            ' per criterion, and must stay in step with Fields and Values by position.
            Dim JoiningOperators(TotalColumns) As Act.Framework.Lookups.LogicalOperator
            Dim SearchTypes(TotalColumns) As Act.Framework.Lookups.OperatorEnum
            Dim LeftParens(TotalColumns) As Byte
            Dim RightParens(TotalColumns) As Byte

            Dim i As Integer
            Dim j As Integer
            Dim z As Integer


            ' Criteria are placed field by field: for fields A, B and addresses x, y they run A=x,
            ' A=y, B=x, B=y, while z counts from 0 to 3.
            For i = 0 To EmailFields.Count - 1
                For j = 0 To EmailAddresses.Count - 1

                    Fields.Add(EmailFields(i).DisplayName.ToString)

                    Values.Add(CStr(EmailAddresses(j)))

                    ' Every criterion is joined with Or and has no parentheses, so a contact
                    ' matches when any one field equals any one address.
                    JoiningOperators(z) = Act.Framework.Lookups.LogicalOperator.Or
                    SearchTypes(z) = Act.Framework.Lookups.OperatorEnum.EqualTo
                    LeftParens(z) = 0
                    RightParens(z) = 0

                    z = z + 1
                Next
            Next

            If IncludeSecondary = True Then
                Dim ThisSecondaryColumn As CriteriaColumn = Nothing
                ' Each use of ACTGetSecondaryLookupFields in this loop calls the function again
                ' and re-reads the contact columns. The first column whose data type is Email
                ' wins, and the loop stops there.
                For i = 0 To ACTGetSecondaryLookupFields.Length - 1
                    If ACTGetSecondaryLookupFields(i).Column.DataType.DataTypeEnum = DataTypeEnum.Email Then
                        ThisSecondaryColumn = ACTGetSecondaryLookupFields(i)
                        Exit For

                    End If
                Next


                Dim SecondaryTotalCols As Integer

                ' Secondary criteria fill the tail of the arrays in address order. With
                ' TotalColumns 8 and 3 addresses, i = 0, 1, 2 lands on 6, 7, 8, the same order
                ' Values receives them. Without an email-typed secondary column none are added.
                If Not ThisSecondaryColumn Is Nothing Then
                    For i = 0 To EmailAddresses.Count - 1
                        SecondaryTotalCols = TotalColumns - (EmailAddresses.Count - 1 - i)
                        Fields.Add(ThisSecondaryColumn.DisplayName.ToString)
                        Values.Add(CStr(EmailAddresses(i)))

                        JoiningOperators(SecondaryTotalCols) = Act.Framework.Lookups.LogicalOperator.Or
                        SearchTypes(SecondaryTotalCols) = Act.Framework.Lookups.OperatorEnum.EqualTo
                        LeftParens(SecondaryTotalCols) = 0
                        RightParens(SecondaryTotalCols) = 0

                    Next
                End If
            End If

            ' The last criterion must not join to a following one, so its joiner is set to None
            ' only after both loops have filled the arrays.
            JoiningOperators(JoiningOperators.Length - 1) = Act.Framework.Lookups.LogicalOperator.None

            ' Fields and Values are passed as arrays whose order matches the operator and
            ' parenthesis arrays index by index; no sort criteria are given.
            Dim theList As Act.Framework.Contacts.ContactList = ACTGetContacts(Fields.ToArray(), Values.ToArray, JoiningOperators, SearchTypes, LeftParens, RightParens, Nothing)

            Return theList

        Catch ex As Exception
            ' Any failure while building or running the lookup is passed on to the caller rather
            ' than shown here.
            Throw ex
        End Try

    End Function

    ' -=-=-= GetGroups -=-=-=-=-= GetGroups - Groups -=-=-= GetGroups -=-=-=-=-=-= 
    Public Function ACTGetGroups( _
            ByVal FieldName As String, _
            ByVal FieldValue As String, _
            Optional ByVal SearchType As Act.Framework.Lookups.OperatorEnum = Act.Framework.Lookups.OperatorEnum.EqualTo _
            ) As Act.Framework.Groups.GroupList
        ' Any failure below jumps to ErrHandler, which shows the message and leaves the function
        ' returning Nothing.
        On Error GoTo ErrHandler

        ' The caller's field name is mapped to the Group table and field names that
        ' GetCriteriaColumn needs.
        Dim MyFieldName As String = ACTGetDBFieldName(FieldName, "Group", False, False, False)
        Dim MyTableName As String = ACTGetDBTableName(FieldName, "Group", False, False, False)


        Dim MyValue As Object
        ' The two data-presence operators only test whether the field is filled, so FieldValue is
        ' ignored and ValueEnum.Empty is sent in its place.
        If SearchType = Act.Framework.Lookups.OperatorEnum.ContainsData Or SearchType = Act.Framework.Lookups.OperatorEnum.DoesNotContainData Then
            MyValue = Act.Framework.Lookups.ValueEnum.Empty
        Else
            MyValue = FieldValue
        End If

        Dim cColumn As CriteriaColumn = ACTFM.Lookups.GetCriteriaColumn(MyTableName, MyFieldName)

        ' Builds a group lookup from this single column criterion; GetGroups then runs it.
        Dim cTheLookup As GroupLookup = ACTFM.Lookups.LookupGroupsReplace(MyValue, SearchType, cColumn)

        'Now, we will fill a group list with the groups that match our criteria above
        Dim gList As Act.Framework.Groups.GroupList
        gList = cTheLookup.GetGroups()

        Return gList

' Reached only on error. Exit Function leaves the function's default result, Nothing, as the
' return value.
ErrHandler:
        MsgBox("ACTGetGroups:  " & Err.Description)
        Exit Function

    End Function

    ''' <summary>
    ''' Builds one Criteria for each entry of FieldName and runs them all as one group lookup.
    ''' FieldValue, JoiningOperator, SearchType, LeftParens and RightParens are read at the same
    ''' index, so each must have at least FieldName.Length entries. There is no error handler here,
    ''' so failures reach the caller.
    ''' </summary>
    Public Function ACTGetGroups( _
            ByVal FieldName() As String, _
            ByVal FieldValue() As String, _
            ByVal JoiningOperator() As Act.Framework.Lookups.LogicalOperator, _
            ByVal SearchType() As Act.Framework.Lookups.OperatorEnum, _
            ByVal LeftParens() As Byte, _
            ByVal RightParens() As Byte, _
            Optional ByVal SortCriteria() As Act.Shared.Collections.SortCriteria = Nothing _
            ) As Act.Framework.Groups.GroupList

        Dim MyFuncName As String = "Dimming Everythin"

        Dim cColumn As CriteriaColumn
        Dim gList As Act.Framework.Groups.GroupList
        Dim gLookup As GroupLookup

        ' One Criteria slot per field name; an empty FieldName array gives an empty criteria
        ' array.
        Dim MyCriteria(0 To FieldName.Length - 1) As Act.Framework.Lookups.Criteria

        MyFuncName = "Doing the for i = 0 stuff"
        Dim i As Integer
        For i = 0 To FieldName.Length - 1

            MyFuncName = "Getting MyFieldName and MyTableName for passed value:  " & FieldName(i)
            Dim MyFieldName As String = ACTGetDBFieldName(FieldName(i), "Group", False, False, False)
            Dim MyTableName As String = ACTGetDBTableName(FieldName(i), "Group", False, False, False)

            MyFuncName = "Getting cColumn for " & MyTableName & "." & MyFieldName
            cColumn = ACTFM.Lookups.GetCriteriaColumn(MyTableName, MyFieldName)

            MyFuncName = "Setting lCriteria(" & i & ")"


            ' An empty value cannot be compared, so it becomes a data-presence test. ContainsData
            ' is kept, and every other operator, EqualTo and NotEqualTo included, becomes
            ' DoesNotContainData.
            If FieldValue(i) = "" Then
                If SearchType(i) <> Act.Framework.Lookups.OperatorEnum.ContainsData Then
                    MyCriteria(i) = New Act.Framework.Lookups.Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), cColumn, Act.Framework.Lookups.OperatorEnum.DoesNotContainData, Act.Framework.Lookups.ValueEnum.Empty)
                Else
                    MyCriteria(i) = New Act.Framework.Lookups.Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), cColumn, Act.Framework.Lookups.OperatorEnum.ContainsData, Act.Framework.Lookups.ValueEnum.Empty)
                End If
            Else
                ' iLen stays -1 when the column length cannot be read or is not positive, and the
                ' value is then passed whole.
                Dim iLen As Integer = -1
                Try
                    If cColumn.Column.Length > 0 Then
                        iLen = cColumn.Column.Length
                    End If
                Catch ex As Exception

                End Try


                If iLen > -1 Then
                    ' Values longer than the column are cut to fit: with a column length of 10,
                    ' "ABCDEFGHIJKL" is sent as "ABCDEFGHIJ".
                    MyCriteria(i) = New Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), cColumn, SearchType(i), Mid(FieldValue(i), 1, iLen))
                Else
                    MyCriteria(i) = New Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), cColumn, SearchType(i), FieldValue(i))
                End If

            End If

        Next

        MyFuncName = "Creating gLookup"
        ' All criteria go into one lookup and are combined by their own joining operators and
        ' parentheses.
        gLookup = ACTFM.Lookups.LookupGroupsReplace(MyCriteria)

        MyFuncName = "Getting gList"
        ' When given, SortCriteria is passed to GetGroups; otherwise the plain GetGroups call is
        ' used.
        If Not SortCriteria Is Nothing Then
            MyFuncName = "Getting gList with SortCriteria"
            gList = gLookup.GetGroups(SortCriteria)
        Else
            MyFuncName = "Gettnig gList without SortCriteria"
            gList = gLookup.GetGroups()
        End If

        Return gList

    End Function

    ''' <summary>
    ''' Turns a criteria table written as XML into the parallel arrays the array overload of
    ''' ACTGetGroups expects, then runs it. Columns are read by position: 0 left parentheses, 2
    ''' field name, 3 operator text, 4 value, 5 right parentheses, 6 joining operator. Column 1 is
    ''' not read.
    ''' </summary>
    Public Function ACTGetGroupsXML( _
            ByVal TheXML As String _
            ) As Act.Framework.Groups.GroupList


        Dim ds As New DataSet
        ' Only the first table of the DataSet is used. XML that yields no table makes Tables(0)
        ' throw, and nothing here catches it.
        ds.ReadXml(General.StringToStream(TheXML))
        Dim dt As DataTable = ds.Tables(0)
        Dim dr As DataRow

        Dim NumRows As Integer = dt.Rows.Count
        ' The arrays use the upper bound NumRows - 1, so zero rows give empty arrays and therefore
        ' an empty set of criteria.
        Dim cColumn(NumRows - 1) As String
        Dim gValue(NumRows - 1) As String
        Dim JoiningOperators(NumRows - 1) As Act.Framework.Lookups.LogicalOperator
        Dim Operators(NumRows - 1) As Act.Framework.Lookups.OperatorEnum
        Dim LeftParens(NumRows - 1) As Byte
        Dim RightParens(NumRows - 1) As Byte

        Dim i As Integer
        For i = 0 To NumRows - 1
            dr = dt.Rows(i)
            cColumn(i) = General.GStr(dr(2))
            gValue(i) = General.GStr(dr(4))
            Dim MyJoiningOperator As String = General.GStr(dr(6))
            ' The joining text must match exactly. "End" marks the last criterion with None, and
            ' any other text leaves the element at the enum's default value.
            If MyJoiningOperator = "And" Then
                JoiningOperators(i) = Act.Framework.Lookups.LogicalOperator.And
            ElseIf MyJoiningOperator = "Or" Then
                JoiningOperators(i) = Act.Framework.Lookups.LogicalOperator.Or
            ElseIf MyJoiningOperator = "End" Then
                JoiningOperators(i) = Act.Framework.Lookups.LogicalOperator.None
            End If


            ' Operator text is compared exactly, but some operators also accept alternate
            ' spellings such as "On or After" or "Within Last [days]". Text that matches nothing
            ' leaves the element at the enum's default value.
            Dim MyOperator As String = General.GStr(dr(3))
            If MyOperator = "Between" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.Between
            ElseIf MyOperator = "Contains" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.Contains
            ElseIf MyOperator = "Contains Data" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.ContainsData
            ElseIf MyOperator = "Does Not Contain Data" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.DoesNotContainData
            ElseIf MyOperator = "Ends With" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.EndsWith
            ElseIf MyOperator = "Equal To" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.EqualTo
            ElseIf MyOperator = "Greater Than" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.GreaterThan
            ElseIf MyOperator = "Greater Than Or Equal To" OrElse MyOperator = "Greater Than or Equal To" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.GreaterThanOrEqualTo
            ElseIf MyOperator = "Less Than" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.LessThan
            ElseIf MyOperator = "Less Than Or Equal To" OrElse MyOperator = "Less Than or Equal To" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.LessThanOrEqualTo
            ElseIf MyOperator = "Not Equal To" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.NotEqualTo
            ElseIf MyOperator = "On Or After" OrElse MyOperator = "On or After" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.OnOrAfter
            ElseIf MyOperator = "On Or Before" OrElse MyOperator = "On or Before" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.OnOrBefore
            ElseIf MyOperator = "Starts With" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.StartsWith
            ElseIf MyOperator = "Within Last" OrElse MyOperator = "Within Last [days]" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.WithinLast
            ElseIf MyOperator = "Within Next" OrElse MyOperator = "Within Next [days]" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.WithinNext
            ElseIf MyOperator = "Older Than" OrElse MyOperator = "Older Than [days]" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.OlderThan
            ElseIf MyOperator = "After Next" OrElse MyOperator = "After Next [days]" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.AfterNext
            ElseIf MyOperator = "Month Equals" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.MonthEquals
            ElseIf MyOperator = "Day Equals" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.DayEquals
            ElseIf MyOperator = "Year Equals" Then
                Operators(i) = Act.Framework.Lookups.OperatorEnum.YearEquals

            End If

            ' Parentheses are stored as runs of characters and counted by length, so "((" in
            ' column 0 gives LeftParens 2. CByte throws if a run is longer than 255.
            LeftParens(i) = CByte(General.GStr(dr(0)).Length)
            RightParens(i) = CByte(General.GStr(dr(5)).Length)

        Next

        ' No sort criteria are passed, so the overload takes its unsorted GetGroups path.
        Dim gList As Act.Framework.Groups.GroupList = ACTGetGroups(cColumn, gValue, JoiningOperators, Operators, LeftParens, RightParens)

        Return gList

    End Function

    ' -=-=-= GetActivities -=-=-=-=-= GetActivities - Activities -=-=-=-=-= GetActivities -=-=-=-=-=-= 
    Public Function ACTGetActivities( _
        ByVal StartDT As Date, _
        ByVal EndDT As Date, _
        Optional ByVal FilterFields() As ActivityField = Nothing, _
        Optional ByVal FilterValues() As Object = Nothing _
        ) As Act.Framework.Activities.ActivityList
        'Gets my activities for a specified date range

        Try
            Dim MyFuncName As String = "dimming stuff"

            Dim fd() As ActivityFieldDescriptor = Nothing
            Dim MyFilter() As ActivityInFilterCriteria = Nothing

            Dim i As Integer
            Dim j As Integer

            ' With filter fields, MyFilter has one slot per field plus a final slot for the
            ' OwnerMemberID criterion. FilterValues is read at the same index as FilterFields, so
            ' it must be at least as long.
            If Not FilterFields Is Nothing Then
                Dim f As ActivityField


                ' i starts at 0 here because it was just declared, and it counts the descriptors
                ' as they are filled.
                ReDim fd(FilterFields.Length - 1)
                MyFuncName = "setting up MyFilter from FilterFields"
                For Each f In FilterFields
                    fd(i) = New ActivityFieldDescriptor(f)
                    i = i + 1
                Next
                ' ReDim takes an upper bound, so MyFilter gets fd.Length + 1 slots. With 2 fields,
                ' slots 0 and 1 hold the field criteria and slot 2 the owner criterion.
                ReDim MyFilter(fd.Length)

                For i = 0 To MyFilter.Length - 2
                    MyFuncName = "Defining MyFilter"
                    MyFilter(i) = New ActivityInFilterCriteria(fd(i), FilterValues(i))
                Next

                Dim oFd As New ActivityFieldDescriptor(ActivityField.OwnerMemberID)
                ' After the For loop, i equals MyFilter.Length - 1, the last slot, so the owner
                ' criterion always goes at the end.
                MyFilter(i) = New ActivityInFilterCriteria(oFd, New Byte() {0, 1})

            Else
                MyFuncName = "setting up MyFilter from nothing"
                ' Without filter fields, the owner criterion is the only filter.
                ReDim MyFilter(0)
                Dim oFd As New ActivityFieldDescriptor(ActivityField.OwnerMemberID)
                MyFilter(0) = New ActivityInFilterCriteria(oFd, New Byte() {0, 1})
            End If


            Dim MyActivity As Activity
            MyFuncName = "dimming MyActivity"

            MyFuncName = "setting up the sort"
            Dim sfd As New ActivityFieldDescriptor(ActivityField.OccurTime)
            Dim aSort As ActivitySortCriteria = New ActivitySortCriteria(sfd, ListSortDirection.Ascending)

            MyFuncName = "Getting the actual aList"
            ' The range is widened by two days on each side before fetching; the exact overlap
            ' test against StartDT and EndDT below removes the extra activities.
            Dim aList As Act.Framework.Activities.ActivityList = ACTFM.Activities.GetActivityList(aSort, MyFilter, StartDT.AddDays(-2), EndDT.AddDays(2))

            ' Kept activities are packed at the front using j, and unfilled slots stay Nothing. An
            ' empty aList gives a zero-length array.
            Dim activityArray(aList.Count - 1) As Activity

            Dim endtime As String
            Dim starttime As String

            Dim activityenddate As Date
            Dim activitystartdate As Date


            MyFuncName = "Going through the activities to make sure they're all what we want"
            For i = 0 To aList.Count - 1
                ' Activities without a displayed time are placed at midnight on both their start
                ' and end dates.
                If aList(i).ListDisplayOccurTime.ToString = "None" Then
                    starttime = "12:00:00 AM"
                    endtime = "12:00:00 AM"
                Else
                    starttime = aList(i).ListDisplayOccurTime
                    endtime = aList(i).ListDisplayOccurEndTime
                End If

                ' The date part of OccurTime is joined with the display time text and converted to
                ' Date implicitly, so the time of day comes from the display fields.
                activitystartdate = Format(aList(i).OccurTime, "yyyy-MM-dd") & " " & starttime
                activityenddate = Format(aList(i).OccurEndTime, "yyyy-MM-dd") & " " & endtime

                ' Keeps any activity that overlaps the range, touching ends included. For
                ' 9:00–17:00 on one day, an 8:00–9:00 activity stays and an 8:00–8:59 one is
                ' dropped.
                If activityenddate.Ticks >= StartDT.Ticks AndAlso activitystartdate.Ticks <= EndDT.Ticks Then
                    activityArray(j) = aList(i)
                    j = j + 1
                End If

            Next i

            ' The array starts with a single Nothing slot, which the first kept activity fills;
            ' each later one grows the array by one. If nothing is kept, the list is empty.
            Dim CleanActivities(0) As Act.Framework.Activities.Activity
            CleanActivities(0) = Nothing

            If Not activityArray Is Nothing Then

                MyFuncName = "Creating the new array of activities)"
                For Each MyActivity In activityArray

                    MyFuncName = "If Not MyActivity is Nothing"
                    If Not MyActivity Is Nothing Then
                        MyFuncName = "if tmpActivities is Nothing"
                        ' Length 1 with slot 0 empty means no activity has been copied in yet.
                        If CleanActivities.Length = 1 And CleanActivities(0) Is Nothing Then
                            CleanActivities(0) = MyActivity
                        Else
                            MyFuncName = "tmpAct() = tmpActivities"
                            Dim tmpAct() As Activity = CleanActivities
                            ReDim CleanActivities(tmpAct.Length)
                            For i = 0 To tmpAct.Length - 1
                                CleanActivities(i) = tmpAct(i)
                            Next
                            ' After the copy loop, i equals tmpAct.Length, the new last slot, so
                            ' the activity is appended and the fetched OccurTime order is kept.
                            CleanActivities(i) = MyActivity
                        End If
                    End If
                Next

                ' If nothing was kept, CleanActivities still holds a single Nothing, so an empty
                ' array is passed instead. The list is built sorted by OccurTime ascending.
                Dim MyActivities As New Act.Framework.Activities.ActivityList(If(CleanActivities(0) Is Nothing, New Activity() {}, CleanActivities), sfd, ListSortDirection.Ascending)


                Return MyActivities
            End If

        Catch ex As Exception
            ' Any failure in the steps above gives Nothing instead of an error.
            Return Nothing
        End Try

        Return Nothing

    End Function


    ' -=-=-= GetHistories -=-=-=-=-= GetHistories - activities -=-=-=-= GetHistories -=-=-=-=-=-=
    Public Function ACTGetHistories(ByVal StartDT As Date, ByVal EndDT As Date, ByVal ForEntityType As String, _
       Optional ByVal HistoryTypes() As Act.Framework.Histories.HistoryType = Nothing) As ArrayList
        'I want a list of histories for the criteria passed.


        On Error GoTo ErrHandler

        ' MyFuncName names the current step so the ErrHandler message can say where the failure
        ' happened.
        Dim MyFuncName As String = "Getting the hList"
        Dim hList As Act.Framework.Histories.HistoryList
        Dim TotalHistories As New ArrayList

        MyFuncName = "Setting up the sortCriteria"
        'This sort criteria is used for the reviewer only.  It doesn't have a function unless you are looking at
        'a list of histories while paging through them (aka the standard Act! history list within a record.)  It doesnt
        'do anything when you are storing the list of histories in a variable such as we are with activities.
        Dim hfd As New Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.StartTime)
        Dim hSort As New Act.Framework.Histories.HistorySortCriteria(hfd, ListSortDirection.Ascending)


        MyFuncName = "Getting the histories for an entity type"
        'Make certain you have allowed your user to "read" secondary users before running the below
        'code.
        Select Case UCase(ForEntityType)
            ' The entity type is matched case-insensitively through UCase. Any other text collects
            ' no histories, and an empty list is returned.
            Case "CONTACT"
                MyFuncName = "Creating MyCList"
                ' Every contact is read and its histories are fetched one contact at a time, so
                ' the work grows with the number of contacts, not with the date range.
                Dim cCList As Act.Framework.Contacts.ContactList = ACTFM.Contacts.GetContacts()

                Dim MyContact As Act.Framework.Contacts.Contact

                MyFuncName = "Creating MyContact"

                MyFuncName = "For each MyContact in MyCList"
                For Each MyContact In cCList

                    MyFuncName = "Getting an hList"
                    hList = ACTFM.Histories.GetHistories(, MyContact)

                    MyFuncName = "if not hList is nothing"
                    If Not hList Is Nothing Then
                        MyFuncName = "For each MyHistory in hList"
                        Dim MyHistory As Act.Framework.Histories.History
                        For Each MyHistory In hList
                            ' Only this contact branch skips Nothing entries; the company and
                            ' group branches add each item as returned.
                            If Not MyHistory Is Nothing Then
                                TotalHistories.Add(MyHistory)
                            End If
                        Next
                    End If
                Next
            Case "COMPANY"

                Dim cCList As Act.Framework.Companies.CompanyList = ACTFM.Companies.GetCompanies()
                Dim MyCompany As Act.Framework.Companies.Company
                For Each MyCompany In cCList
                    hList = ACTFM.Histories.GetHistories(, MyCompany)
                    If Not hList Is Nothing Then
                        Dim MyHistory As Act.Framework.Histories.History
                        For Each MyHistory In hList
                            TotalHistories.Add(MyHistory)
                        Next
                    End If
                Next
            Case "GROUP"

                Dim cCList As Act.Framework.Groups.GroupList = ACTFM.Groups.GetGroups()
                Dim MyGroup As Act.Framework.Groups.Group
                For Each MyGroup In cCList
                    hList = ACTFM.Histories.GetHistories(, MyGroup)
                    If Not hList Is Nothing Then
                        Dim MyHistory As Act.Framework.Histories.History
                        For Each MyHistory In hList
                            TotalHistories.Add(MyHistory)
                        Next
                    End If
                Next

        End Select

        'Here we will filter by type and by time.

        Dim RemovalArray As New ArrayList()
        Dim KeepHistoryType As Boolean = False

        MyFuncName = "Filtering types"
        Dim MyHistory1 As Act.Framework.Histories.History
        Dim MyHistoryType As Act.Framework.Histories.HistoryType
        For Each MyHistory1 In TotalHistories
            ' When HistoryTypes is Nothing, no history is removed by type. Otherwise each history
            ' must match one of the listed types.
            If Not HistoryTypes Is Nothing Then
                For Each MyHistoryType In HistoryTypes
                    ' Is compares references, so a type matches only when it is the same
                    ' HistoryType object as one in HistoryTypes.
                    If MyHistory1.HistoryType Is MyHistoryType Then
                        KeepHistoryType = True
                        Exit For
                    End If
                Next
                If KeepHistoryType = False Then
                    ' Removals are collected in a separate list because removing items from
                    ' TotalHistories inside its own For Each would throw.
                    RemovalArray.Add(MyHistory1)
                Else
                    ' The flag is reset after each kept history so the next one starts unmatched.
                    KeepHistoryType = False

                End If
            End If
        Next

        MyFuncName = "Filtering by time"
        For Each MyHistory1 In TotalHistories
            ' Drops histories that lie wholly outside the range, meaning those that start after
            ' EndDT or end before StartDT. A history that ends exactly at StartDT stays.
            If MyHistory1.StartTime.Ticks > EndDT.Ticks Or MyHistory1.EndTime.Ticks < StartDT.Ticks Then
                RemovalArray.Add(MyHistory1)
            End If
        Next


        MyFuncName = "removing the ones we don't want"
        'Here we remove all the histories we want to exclude
        Dim HistoryToRemove As Act.Framework.Histories.History
        ' A history that fails both filters is listed twice. ArrayList.Remove drops the first
        ' match and does nothing once the item is gone.
        For Each HistoryToRemove In RemovalArray
            TotalHistories.Remove(HistoryToRemove)
        Next

        Return TotalHistories

' Reached only on error. The message names the step held in MyFuncName, and the function returns
' Nothing.
ErrHandler:
        MsgBox("ACTGetHistories:  " & Err.Description & vbCrLf & "Error occurred while " & MyFuncName)
        Exit Function

    End Function

End Module
