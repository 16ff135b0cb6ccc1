Option Strict Off
Option Explicit On

Imports System.Xml.XPath
Imports System.Security.Cryptography
Imports Act.UI
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Lookups
Imports Act.Framework.Companies
Imports Act.Framework.SalesStages
Imports Act.Framework.Accounts
Imports Act.Shared.Collections
Imports Act.Framework.MutableEntities
Imports CompanyLookupContacts.General
Imports RallaNix.SharedAPIs
Imports Act.UI.Core.Shared
Imports Act.UI.UIManager
Imports Act.UI.Core.Enums

Partial Module ACTFMFunctions

    Public Function ACTGetCompaniesXML(ByVal TheXML As String) As CompanyList

        Dim ds As New DataSet
        ' Only the first table of the XML is read. Each row is one criterion, and its columns are
        ' taken by position: 2 field, 3 operator text, 4 value, 6 joining word.
        ds.ReadXml(General.StringToStream(TheXML))

        Dim cDataTable As DataTable

        cDataTable = ds.Tables(0)

        Dim Count As Integer
        Count = cDataTable.Rows.Count

        ' With zero rows these bounds are -1, which gives empty arrays, and empty arrays are
        ' passed on to ACTGetCompanies.
        Dim ColumnNames(Count - 1) As String
        Dim Values(Count - 1) As String
        Dim LogicalOperators(Count - 1) As LogicalOperator
        Dim cDataRow As DataRow
        Dim i As Integer
        Dim OperatorsEnumerations(Count - 1) As OperatorEnum
        ' Each length is stored in a Byte, so text in item 0 or item 5 longer than 255 characters
        ' raises an OverflowException instead of being truncated.
        Dim FormattedStrings(Count - 1) As Byte
        Dim PreparedStrings(Count - 1) As Byte

        For i = 0 To Count - 1
            cDataRow = cDataTable.Rows(i)

            ColumnNames(i) = cDataRow.Item(2)
            Values(i) = cDataRow.Item(4)

            ' Matching is case-sensitive, which is why several labels are listed in both
            ' capitalisations. An unmatched label leaves the element at its enum default.
            Select Case GStr(cDataRow.Item(6))
                Case "And" : LogicalOperators(i) = LogicalOperator.And
                Case "Or" : LogicalOperators(i) = LogicalOperator.Or
                Case "End" : LogicalOperators(i) = LogicalOperator.End
            End Select

            ' The day-based labels "Older Than" and "After Next" map to Before and After.
            Select Case GStr(cDataRow.Item(3))
                Case "Between" : OperatorsEnumerations(i) = OperatorEnum.Between
                Case "Contains" : OperatorsEnumerations(i) = OperatorEnum.Contains
                Case "Contains Data" : OperatorsEnumerations(i) = 100
                Case "Does Not Contain Data" : OperatorsEnumerations(i) = 101
                Case "Ends With" : OperatorsEnumerations(i) = OperatorEnum.EndsWith
                Case "Equal To" : OperatorsEnumerations(i) = OperatorEnum.EqualTo
                Case "Greater Than" : OperatorsEnumerations(i) = OperatorEnum.GreaterThan
                Case "Greater Than Or Equal To", "Greater Than or Equal To" : OperatorsEnumerations(i) = OperatorEnum.GreaterThanOrEqualTo
                Case "Less Than" : OperatorsEnumerations(i) = OperatorEnum.LessThan
                Case "Less Than Or Equal To", "Less Than or Equal To" : OperatorsEnumerations(i) = OperatorEnum.LessThanOrEqualTo
                Case "Not Equal To" : OperatorsEnumerations(i) = OperatorEnum.NotEqualTo
                Case "On Or After", "On or After" : OperatorsEnumerations(i) = OperatorEnum.OnOrAfter
                Case "On Or Before", "On or Before" : OperatorsEnumerations(i) = OperatorEnum.OnOrBefore
                Case "Starts With" : OperatorsEnumerations(i) = OperatorEnum.StartsWith
                Case "Within Last", "Within Last [days]" : OperatorsEnumerations(i) = OperatorEnum.WithinLast
                Case "Within Next", "Within Next [days]" : OperatorsEnumerations(i) = OperatorEnum.WithinNext
                Case "Older Than", "Older Than [days]" : OperatorsEnumerations(i) = OperatorEnum.Before
                Case "After Next", "After Next [days]" : OperatorsEnumerations(i) = OperatorEnum.After
                Case "Month Equals" : OperatorsEnumerations(i) = OperatorEnum.MonthEquals
                Case "Day Equals" : OperatorsEnumerations(i) = OperatorEnum.DayEquals
                Case "Year Equals" : OperatorsEnumerations(i) = OperatorEnum.YearEquals
            End Select

            FormattedStrings(i) = cDataRow.Item(0).ToString.Length
            PreparedStrings(i) = cDataRow.Item(5).ToString.Length

        Next

        ACTGetCompaniesXML = ACTGetCompanies(ColumnNames, Values, LogicalOperators, OperatorsEnumerations, FormattedStrings, PreparedStrings, Nothing)

    End Function
    Public Function ACTGetContact(ByVal FieldName As String, ByVal FieldValue As Object, _
        Optional ByVal SearchType As OperatorEnum = OperatorEnum.EqualTo) As Contact
        ' Any failure, including an unknown field name that leaves no descriptor, ends here and
        ' returns Nothing without a message.
        On Error GoTo errHandler

        Dim cColumn As CriteriaColumn
        Dim cList As ContactList

        Dim cFieldDescriptor As ContactFieldDescriptor

        cFieldDescriptor = CType(ACTGetDBFieldObject(FieldName, "Contact"), ContactFieldDescriptor)

        'If it's a YES/NO field, make sure that if they passed True or False, change it to 1 or 2
        If cFieldDescriptor.ACTFieldType = ACTDataTypes.CheckBox Then
            If GBool(FieldValue) = True Then
                FieldValue = ValueEnum.True
            Else
                FieldValue = ValueEnum.False
            End If
        End If

        cColumn = ACTFM.Lookups.GetCriteriaColumn(ACTGetDBFieldObject(FieldName, "Contact"))

        Dim cLookup As ContactLookup
        Dim Criteria(0) As Criteria

        Criteria(0) = New Criteria(LogicalOperator.End, 0, 0, cColumn, SearchType, FieldValue)

        cLookup = ACTFM.Lookups.LookupContactsReplace(Criteria, True, True)

        cList = cLookup.GetContacts()

        ' And evaluates both sides, so a Nothing list makes Count throw and lands in the error
        ' handler, which also returns Nothing.
        If Not cList Is Nothing And cList.Count > 0 Then
            ACTGetContact = cList.Item(0)
            Exit Function
        Else
            Exit Function
        End If
        Exit Function
' Returns Nothing when no contact matches or when an error occurs.
errHandler:
        Exit Function

    End Function
    Public Function ACTGetContact(ByVal FieldName() As String, _
        ByVal FieldValue() As Object, _
        Optional ByVal JoiningOperator As LogicalOperator = LogicalOperator.And, _
        Optional ByVal SearchType As OperatorEnum = OperatorEnum.EqualTo) _
        As Contact

        On Error GoTo errHandler

        Dim ColumnToSearch As String
        Dim TableOfField As String
        Dim cColumn As CriteriaColumn
        Dim cList As ContactList
        Dim cLookup As ContactLookup

        Dim i As Integer

        Dim sItem As String

        ' sItem records the current step so the error message can say where the failure happened.
        sItem = "Dimming Everything"
        cList = Nothing
        ACTGetContact = Nothing
        cLookup = Nothing
        cColumn = Nothing

        ' FieldValue must have at least as many entries as FieldName, or the loop fails with an
        ' index error that is reported by message box.
        Dim Criteria(FieldName.Length - 1) As Criteria

        sItem = "For i = 0 to FieldName.Length - 1 (" & FieldName.Length - 1 & ")"
        For i = 0 To FieldName.Length - 1
            ' Each criterion finds its own column; none is carried over from the one before.
            cColumn = Nothing

            'First, get the information about the contact
            'If the item that we're supposed to be retrieving is not a
            'Secondary one, fill out the Column, Table, etc info.
            If Not IsInStr(FieldName(i), "Secondary") Then
                ColumnToSearch = ACTGetDBFieldName(FieldName(i), "Contact")
                TableOfField = ACTGetDBTableName(FieldName(i), "Contact")

                sItem = "Getting cColumn for " & TableOfField & "." & ColumnToSearch
                'Now, get a reference to the criteria column
                cColumn = ACTFM.Lookups.GetCriteriaColumn(TableOfField, ColumnToSearch, True)

                ' If no column is found by table and column name, the field descriptor is used to
                ' get the column instead.
                If cColumn Is Nothing Then
                    cColumn = ACTFM.Lookups.GetCriteriaColumn(ACTGetDBFieldObject(FieldName(i), "Contact", , True))
                End If
                'Otherwise, if it is a Secondary lookup field, then do it this way
            Else
                'Get a reference to the primary field to 
                'search by that you've passed in
                'and set it to cColumn for use by the
                'remainder of the code block
                Dim Columns() As CriteriaColumn

                Columns = ACTGetSecondaryLookupFields()

                For x As Integer = 0 To Columns.Length - 1
                    If Columns(x).DisplayName.ToString.ToUpper = FieldName(i).ToUpper Then
                        cColumn = Columns(x)
                        Exit For
                    End If
                Next x
            End If
            'Now, make sure that the Joining operator is set to end
            If i = FieldName.Length - 1 Then
                JoiningOperator = LogicalOperator.End
            End If

            Dim cFieldDescriptor As ContactFieldDescriptor
            cFieldDescriptor = CType(ACTGetDBFieldObject(FieldName(i), "Contact"), ContactFieldDescriptor)

            'If it's a YES/NO field, make sure that if they passed True or False, change it to 1 or 2
            If cFieldDescriptor.ACTFieldType = ACTDataTypes.CheckBox Then
                ' This writes into the caller's array, so after the call the caller sees
                ' ValueEnum.True or ValueEnum.False where it passed True or False.
                If GBool(FieldValue(i)) = True Then
                    FieldValue(i) = ValueEnum.True
                Else
                    FieldValue(i) = ValueEnum.False
                End If
            End If

            'Insert into the criteria
            If GStr(FieldValue(i)) = "" Then
                ' An empty value becomes a Does Not Contain Data test unless ContainsData was
                ' asked for, so the only way to test for presence is to pass "" with ContainsData.
                If SearchType <> OperatorEnum.ContainsData Then
                    'If the field value was "", then we need to search for
                    'fields that do not contain data
                    Criteria(i) = New Criteria(JoiningOperator, 0, 0, cColumn, CType(OperatorEnum.DoesNotContainData, OperatorEnum), ValueEnum.ContainsData)
                Else
                    Criteria(i) = New Criteria(JoiningOperator, 0, 0, cColumn, CType(OperatorEnum.ContainsData, OperatorEnum), ValueEnum.ContainsData)
                End If
            Else
                'otherwise, we're searching for the value that was passed into the function
                Criteria(i) = New Criteria(JoiningOperator, 0, 0, cColumn, SearchType, FieldValue(i))
            End If
        Next

        sItem = "Populating cLookup"
        'Now, get the contactLookup with the Criteria loaded
        cLookup = ACTFM.Lookups.LookupContactsReplace(Criteria, True, True)

        sItem = "Populating cList"
        'Now, Populate the cList variable with the Contacts
        cList = cLookup.GetContacts()

        sItem = "Making sure that cList isn't nothing, and is longer than 0 elements"
        If Not cList Is Nothing And cList.Count > 0 Then
            'If there are any items in the list, then return the first one!

            ACTGetContact = cList.Item(0)

            sItem = Nothing
            cList = Nothing
            cLookup = Nothing
            Criteria = Nothing
            ColumnToSearch = Nothing
            TableOfField = Nothing
            i = Nothing

            Exit Function
        Else
            'otherwise, just return nothing because we couldn't find anything in the system!

            sItem = Nothing
            cList = Nothing
            cLookup = Nothing
            Criteria = Nothing
            ColumnToSearch = Nothing
            TableOfField = Nothing
            ACTGetContact = Nothing

            GC.Collect()

            Exit Function
        End If

        Exit Function
errHandler:
        MsgBox("ACTGetContact:  " & Err.Description & vbCrLf & "Error occurred while " & sItem)

        Exit Function

    End Function
    Public Function ACTGetContacts(ByVal FieldName As String, _
        ByVal FieldValue As Object, _
        Optional ByVal SearchType As OperatorEnum = OperatorEnum.EqualTo) _
        As ContactList

        ' Any exception returns Nothing with no message, so callers cannot tell a failure apart
        ' from a lookup that was never made.
        Try
            Dim cColumn As CriteriaColumn
            Dim cList As ContactList
            Dim cLookup As ContactLookup

            ' The first lookup takes FieldName as a raw column of the "Contacts" table. If that
            ' fails, it falls back to the field descriptor resolved from the display name.
            cColumn = ACTFM.Lookups.GetCriteriaColumn("Contacts", FieldName, False)

            If cColumn Is Nothing Then
                cColumn = ACTFM.Lookups.GetCriteriaColumn(ACTGetDBFieldObject(FieldName, "Contact"))
            End If
            Dim I As Object

            'First, make sure that the searchtype is anything but
            'containsdata and doesnotcontaindata - since
            'those values aren't relavent to the Value in the 
            'function
            If SearchType = OperatorEnum.ContainsData Or SearchType = OperatorEnum.DoesNotContainData Then
                I = ValueEnum.ContainsData
            Else
                'Check to see if the field value that was passed
                'in was a Boolean (YES/No Value)
                Dim cFieldDescriptor As ContactFieldDescriptor
                cFieldDescriptor = CType(ACTGetDBFieldObject(FieldName, "Contact"), ContactFieldDescriptor)

                'If it's a YES/NO field, make sure that if they passed True or False, change it to 1 or 2
                If cFieldDescriptor.ACTFieldType = ACTDataTypes.CheckBox Then
                    If GBool(FieldValue) = True Then
                        I = ValueEnum.True
                    Else
                        I = ValueEnum.False
                    End If
                    FieldValue = I
                    'otherwsie, check to see if the type of value is a datetype
                ElseIf TypeOf FieldValue Is Date Then
                    ' Dates are sent as year, month and day without leading zeros, so a date in
                    ' March is sent with month 3, not 03.
                    I = CDate(FieldValue).ToString("yyyy-M-d")
                ElseIf TypeOf FieldValue Is String Then
                    I = FieldValue
                Else
                    I = CStr(FieldValue)
                End If
            End If

            'Next, create the criteria
            Dim criteria(0) As Criteria

            criteria(0) = New Criteria(LogicalOperator.End, 0, 0, cColumn, SearchType, I)

            'Then, get the contact lookup using the criteria 
            cLookup = ACTFM.Lookups.LookupContactsReplace(criteria, True, True)

            cList = cLookup.GetContacts()

            'Return the list!
            ACTGetContacts = cList
        Catch ex As Exception
            ACTGetContacts = Nothing
        End Try

    End Function

    Public Function ACTGetContacts(ByVal FieldName As String, _
ByVal FieldValue As Object, _
ByVal SortCriteria() As SortCriteria) As ContactList

        On Error GoTo errHandler

        Dim cColumn As CriteriaColumn
        Dim cList As ContactList
        Dim cLookup As ContactLookup

        ' This overload always searches with EqualTo. Sorting is applied when the contacts are
        ' fetched.
        Dim SearchType As OperatorEnum = OperatorEnum.EqualTo

        Dim FieldWantedName As String
        Dim TableName As String

        FieldWantedName = ACTGetDBFieldName(FieldName, "Contact")
        TableName = ACTGetDBTableName(FieldName, "Contact")

        cColumn = ACTFM.Lookups.GetCriteriaColumn(TableName, FieldWantedName, True)


        Dim I As Object

        'First, make sure that the searchtype is anything but
        'containsdata and doesnotcontaindata - since
        'those values aren't relavent to the Value in the 
        'function
        If SearchType = OperatorEnum.ContainsData Or SearchType = OperatorEnum.DoesNotContainData Then
            I = ValueEnum.ContainsData
        Else
            'Check to see if the field value that was passed
            'in was a Boolean (YES/No Value)
            Dim cFieldDescriptor As ContactFieldDescriptor
            cFieldDescriptor = CType(ACTGetDBFieldObject(FieldName, "Contact"), ContactFieldDescriptor)

            'If it's a YES/NO field, make sure that if they passed True or False, change it to 1 or 2
            If cFieldDescriptor.ACTFieldType = ACTDataTypes.CheckBox Then
                If GBool(FieldValue) = True Then
                    I = ValueEnum.True
                Else
                    I = ValueEnum.False
                End If
                FieldValue = I
                'otherwsie, check to see if the type of value is a datetype
            ElseIf TypeOf FieldValue Is Date Then
                I = CDate(FieldValue).ToString("yyyy-M-d")
            ElseIf TypeOf FieldValue Is String Then
                I = FieldValue
            Else
                I = CStr(FieldValue)
            End If
        End If

        'Next, create the criteria
        Dim criteria(0) As Criteria

        criteria(0) = New Criteria(LogicalOperator.End, 0, 0, cColumn, SearchType, I)

        'Then, get the contact lookup using the criteria 
        cLookup = ACTFM.Lookups.LookupContactsReplace(criteria, True, True)

        ' SortCriteria is passed through as given to order the returned list.
        cList = cLookup.GetContacts(SortCriteria)

        'Return the list!
        ACTGetContacts = cList

        Exit Function
' Errors are reported by message box and the function returns Nothing.
errHandler:
        MsgBox("ACTGetContacts:  " & Err.Description)
        Exit Function

    End Function

End Module
