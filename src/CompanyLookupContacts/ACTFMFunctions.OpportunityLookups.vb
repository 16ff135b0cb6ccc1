Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Collections
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Imports Act
Imports Act.Framework
Imports Act.Framework.Opportunities
Imports Act.Framework.Organizations
Imports Act.Shared.Extensions
Imports Act.Shared.Collections

Imports RallaNix

Partial Module ACTFMFunctions

    ''' <summary>
    ''' Every function here reads ACTFM, so it must be assigned before any of them is called.
    ''' </summary>
    Friend WithEvents ACTFM As Act.Framework.ActFramework

    ''' <summary>
    ''' Loads every opportunity and filters in memory by equality on each named field. If either
    ''' array is Nothing, every opportunity matches. FieldValue needs at least as many entries as
    ''' FieldName.
    ''' </summary>
    Public Function ACTGetOpportunities(ByVal FieldName() As String, ByVal FieldValue() As Object) As Act.Framework.Opportunities.Opportunity()
        Dim cOpportunities As New ArrayList
        Dim cOpportunityList As Act.Framework.Opportunities.OpportunityList
        Dim xLoop As Integer
        Dim xMatch As Boolean = True
        Dim xOpp As Act.Framework.Opportunities.Opportunity
        Dim rOpportunities As Act.Framework.Opportunities.Opportunity()

        'Fill cOpportunityList with all opportunities in ACT!
        cOpportunityList = ACTFM.Opportunities.GetOpportunities(Nothing)

        For Each xOpp In CType(cOpportunityList, DataList)
            ' Reset for each opportunity. Otherwise one failed match would exclude every later
            ' opportunity.
            xMatch = True
            If FieldName IsNot Nothing And FieldValue IsNot Nothing Then
                For xLoop = 0 To FieldName.Length - 1
                    ' The loop does not stop at the first mismatch. Any single mismatch excludes
                    ' the opportunity.
                    If Not GetData(xOpp, FieldName(xLoop), False, False, True) = FieldValue(xLoop) Then xMatch = False
                Next
            End If
            If xMatch Then cOpportunities.Add(xOpp)
        Next

        ' With no matches this ReDim gives a zero-length array, not Nothing.
        ReDim rOpportunities(cOpportunities.Count - 1)
        For xLoop = 0 To cOpportunities.Count - 1
            rOpportunities(xLoop) = cOpportunities(xLoop)
        Next

        Return rOpportunities

    End Function

    ''' <summary>
    ''' Builds one criterion per FieldName entry. FieldValue, JoiningOperator, SearchType,
    ''' LeftParens and RightParens are read at the same index, so each needs at least
    ''' FieldName.Length elements. FieldValue and SearchType are changed in place. Any exception is
    ''' shown in a message box, and the function then returns Nothing.
    ''' </summary>
    Public Function ACTGetOpportunities(ByVal FieldName() As String, ByVal FieldValue() As Object, _
     ByVal JoiningOperator() As Act.Framework.Lookups.LogicalOperator, _
     ByVal SearchType() As Act.Framework.Lookups.OperatorEnum, _
     ByVal LeftParens() As Byte, _
     ByVal RightParens() As Byte, _
     Optional ByVal SortCriteria() As Act.Shared.Collections.SortCriteria = Nothing) As Act.Framework.Opportunities.OpportunityList

        'This function accepts an array of field names plus values and uses that information to create a 
        'cLookup object that allows you to search for data in ACT! and have n number of criteria.

        'FieldName() is an array of field names you want to search on.
        'FieldValue() is a corresponding array that contains the value you're searching for in each field.
        'JoiningOperator() defines if records must meet criteria 1 AND 2 (eJoiningOperator.And) or criteria 1 OR 2 (eJoiningOperator.Or)
        'SearchType() is an array of search types, contains the actual type of search you're performing
        'LeftParens() number of left parenthesis at the beginning of the sql statement
        'RightParens() number of right parenthesis at the end of the sql statement

        'As this was being developed, I discovered there was some confusion on how to pass booleans and dates to ACT! in this
        'cLookup object. One would assume that just like storing values, you should use the special functions provided
        'for this purpose. However the behavior you get when filtering using cLookups is the exact opposite. To search a 
        'boolean field you must use 1 or 2 to represent yes or no. To search a date you must pass a string in the format
        'yyyy-MM-dd hh:nn:ss.

        'There were two additional area where custom code was implemented. The first was in the ability to do "ends with" searchs.
        'Because of the way cLookup is constructed, if you pass a "%" in at the beginning when you did a starts with, that is 
        'interpreted as an "ends with". To allow for this, in advanced mode, I had to hijack the end with "End Paren" option in 
        'the logic op dropdown. In simple mode, this option was disabled entirely. Because of this, if you want to do an "ends with"
        'search in simple mode you must use this function.

        'The second was in searching the text version of boolean fields. Because 1 and 2 are the only valid values, I had to 
        'add a way for the user to use the actual values, Yes or No in this case. That code was added as well.

        Dim lLookup As Act.Framework.Lookups.OpportunityLookup
        ' lText records the current step so the error message can say where the failure happened.
        Dim lText As String = "Dimming Everything"
        Dim lCol As Act.Framework.Lookups.CriteriaColumn = Nothing
        Dim lCriteria As New List(Of Act.Framework.Lookups.Criteria)
        Dim lGenText As String = ""
        Dim lMyFieldName As String
        Dim lMyTableName As String
        Dim lValue As Object = Nothing
        Dim cList As Act.Framework.Opportunities.OpportunityList

        Try

            Dim lEntities() As Act.Framework.MetaData.Entity = ACTFM.Lookups.GetEntities()
            Dim lEntity As Act.Framework.MetaData.Entity = Nothing

            ' If more than one entity is named OPPORTUNITY, the last one wins. If none is, lEntity
            ' stays Nothing.
            For i As Integer = 0 To lEntities.Length - 1
                If lEntities(i).Name.ToUpper = "OPPORTUNITY" Then
                    lEntity = lEntities(i)
                End If
            Next

            Dim lColumns() As Act.Framework.Lookups.CriteriaColumn = ACTFM.Lookups.GetColumnsByEntity(lEntity)

            'Loop through each value in the Value() array
            lText = "Doing the for i = 0 stuff"
            For i As Integer = 0 To FieldName.Length - 1

                'get the cColumn
                lText = "Getting MyFieldName and MyTableName for passed value:  " & FieldName(i)
                ' One blank field name aborts the whole lookup and returns Nothing. It does not
                ' just skip that condition.
                If Trim(FieldName(i)) = "" Then
                    ACTGetOpportunities = Nothing
                    Exit Function
                Else
                    lMyFieldName = ACTGetDBFieldName(FieldName(i), "Opportunity", False, False, False)
                    lMyTableName = ACTGetDBTableName(FieldName(i), "Opportunity", False, False, False)
                End If

                lText = "Getting cColumn for " & lMyTableName & "." & lMyFieldName

                ' get real column name and table name for passed Friendly ACT field name and/or display text value
                ' if you see this code elsewhere - it is there because I have used both the actual and friendly 
                ' names interchangeably
                For y As Integer = 0 To lColumns.Length - 1
                    Try
                        ' Each column is tested inside its own Try, so a column whose Table or
                        ' Column throws does not stop the scan.
                        If lColumns(y).Table.Name.ToUpper = lMyTableName And (lColumns(y).Column.Name.ToUpper = lMyFieldName.ToUpper Or IsInStr(lMyFieldName.ToUpper, lColumns(y).Column.Name.ToUpper)) Then
                            lCol = lColumns(y)
                            Exit For
                        End If
                    Catch ex As Exception

                    End Try
                Next

                ' Second pass compares the name exactly as passed against the display name and the
                ' raw column name.
                If lCol Is Nothing Then
                    ' try asking for column by passed text or by display name instead
                    For y As Integer = 0 To lColumns.Length - 1
                        Try
                            If lColumns(y).DisplayName.ToUpper = FieldName(i).ToUpper Or lColumns(y).Column.Name.ToUpper = FieldName(i).ToUpper Then
                                lCol = lColumns(y)
                                Exit For
                            End If
                        Catch ex As Exception

                        End Try
                    Next

                End If
                ' A name that matches no column adds no criterion. That condition is silently
                ' dropped and the lookup runs on the rest.
                If lCol IsNot Nothing Then
                    lText = "Setting lCriteria(" & i & ")"

                    ' for "has data" and 'doesn't have data' set value to data type
                    If SearchType(i) = Act.Framework.Lookups.OperatorEnum.HasData Or SearchType(i) = Act.Framework.Lookups.OperatorEnum.DoesNotHaveData Then
                        lValue = Act.Framework.Lookups.ValueEnum.GetsData
                    Else
                        Dim cFieldObj As Object

                        cFieldObj = ACTGetDBFieldObject(FieldName(i), "Opportunity", False, False)
                        If cFieldObj IsNot Nothing Then

                            'Set value for boolean fields
                            If cFieldObj.ACTFieldType = Act.Framework.Database.FieldDataType.Boolean Then
                                ' Boolean fields are matched as OptionOn or OptionOff, not as the
                                ' raw value. FieldValue(i) is overwritten so the empty-value check
                                ' below sees the enum value and not the caller's text.
                                If GBool(FieldValue(i)) Then
                                    lValue = Act.Framework.Lookups.ValueEnum.OptionOn
                                Else
                                    lValue = Act.Framework.Lookups.ValueEnum.OptionOff
                                End If
                                FieldValue(i) = lValue

                                'Set value for date fields
                            ElseIf cFieldObj.ACTFieldType = Act.Framework.Database.FieldDataType.DateField _
                              Or cFieldObj.ACTFieldType = Act.Framework.Database.FieldDataType.DateTimeField _
                              Or cFieldObj.ACTFieldType = Act.Framework.Database.FieldDataType.TimeField _
                              Or cFieldObj.ACTFieldType = Act.Framework.Database.FieldDataType.DurationField Then
                                ' A date that cannot be converted falls back to 1900-01-01
                                ' 00:00:00 so the lookup can still be built.
                                Try
                                    FieldValue(i) = GDate(FieldValue(i))
                                Catch ex As Exception
                                    FieldValue(i) = CDate("1900-01-01 00:00:00")
                                End Try
                                lValue = FieldValue(i)

                                'Set value for number fields
                            ElseIf cFieldObj.ACTFieldType = Act.Framework.Database.FieldDataType.FloatField _
                              Or cFieldObj.ACTFieldType = Act.Framework.Database.FieldDataType.CurrencyField _
                              Or cFieldObj.ACTFieldType = Act.Framework.Database.FieldDataType.IntegerField _
                              Or cFieldObj.ACTFieldType = Act.Framework.Database.FieldDataType.DecimalField Then
                                ' A number that cannot be converted falls back to -1.
                                Try
                                    FieldValue(i) = CDec(GVal(FieldValue(i)))
                                Catch ex As Exception
                                    FieldValue(i) = -1
                                End Try
                                lValue = FieldValue(i)
                                ' Set value for all other field types
                            Else
                                If TypeOf FieldValue(i) Is Date Then
                                    ' Month and day are written without leading zeros here. The
                                    ' branch below, used when no field object is found, pads them
                                    ' with zeros.
                                    lValue = CDate(FieldValue(i)).ToString("yyyy-M-d")   'Date Fields

                                ElseIf TypeOf FieldValue(i) Is DateTime Then
                                    lValue = CDate(FieldValue(i)).ToString("yyyy-M-d h:mm:ss")   'Text Fields using Starts With for same day time like Create Date

                                    'Set value for text fields 
                                ElseIf TypeOf FieldValue(i) Is String Then
                                    'truncate string as needed
                                    If lCol.Column.Length > 0 Then
                                        ' Text is cut to the column length. With a length of 50, a
                                        ' 60-character value keeps its first 50 characters. A
                                        ' length of 0 means no cut.
                                        lValue = Mid(FieldValue(i), 1, lCol.Column.Length)
                                    Else
                                        lValue = CStr(FieldValue(i))
                                    End If
                                Else
                                    'truncate string as needed
                                    If lCol.Column.Length > 0 Then
                                        lValue = Mid(FieldValue(i), 1, lCol.Column.Length)
                                    Else
                                        lValue = GStr(FieldValue(i))
                                    End If
                                End If
                            End If

                        Else 'cFieldObj Is Nothing
                            If TypeOf FieldValue(i) Is Date Then
                                lValue = CDate(FieldValue(i)).ToString("yyyy-MM-dd")   'Date Fields

                            ElseIf TypeOf FieldValue(i) Is DateTime Then
                                lValue = CDate(FieldValue(i)).ToString("yyyy-MM-dd hh:mm:ss")   'Text Fields using Starts With for same day time like Create Date

                                'Set value for text fields 
                            ElseIf TypeOf FieldValue(i) Is String Then
                                'truncate string as needed
                                If lCol IsNot Nothing Then
                                    If lCol.Column.Length > 0 Then
                                        lValue = Mid(FieldValue(i), 1, lCol.Column.Length)
                                    Else
                                        lValue = CStr(FieldValue(i))
                                    End If
                                End If

                            Else
                                'truncate string as needed
                                If lCol IsNot Nothing Then
                                    If lCol.Column.Length > 0 Then
                                        lValue = Mid(FieldValue(i), 1, lCol.Column.Length)
                                    Else
                                        lValue = GStr(FieldValue(i))
                                    End If
                                End If
                            End If
                        End If

                    End If

                    ' initialise value for empty values.
                    If lValue = Nothing Then lValue = FieldValue(i)
                    ' An empty value is read as a search for blanks, so the operator becomes
                    ' DoesNotHaveData. This writes into the caller's SearchType array, and the new
                    ' operator stays there after the call. A HasData operator is left alone.
                    If (GStr(FieldValue(i)) = "" Or GStr(FieldValue(i)) = String.Empty Or GStr(FieldValue(i)) = Nothing) And SearchType(i) <> Act.Framework.Lookups.OperatorEnum.HasData Then
                        ' if no value passed, assume user is looking for blanks.
                        SearchType(i) = Act.Framework.Lookups.OperatorEnum.DoesNotHaveData
                        lValue = Act.Framework.Lookups.ValueEnum.GetsData
                    ElseIf SearchType(i) = Act.Framework.Lookups.OperatorEnum.HasData Then
                        lValue = Act.Framework.Lookups.ValueEnum.GetsData
                    End If

                    ' Criteria keep the order of FieldName, and the joining operators and parens
                    ' depend on that order.
                    lCriteria.Add(New Act.Framework.Lookups.Criteria(JoiningOperator(i), LeftParens(i), RightParens(i), lCol, SearchType(i), lValue))

                End If
                ' Reset lCol before the next field, because the fallback search only runs while
                ' lCol Is Nothing.
                lCol = Nothing
                lMyFieldName = ""
                lMyTableName = ""
            Next i

            lText = "Creating cLookup"

            lLookup = ACTFM.Lookups.LookupOpportunitiesReplace(lCriteria.ToArray)

            lText = "Getting cList"
            If SortCriteria IsNot Nothing Then
                cList = lLookup.GetOpportunities(SortCriteria)
            Else
                cList = lLookup.GetOpportunities(Nothing)
            End If

            Return cList

        Catch ex As Exception

            ' Lists the criteria as text for the error message.
            For i As Integer = 0 To lCriteria.Count - 1
                lGenText = lGenText _
                    & "Criteria(" & i & ") = New Criteria(" & CType(JoiningOperator(i), Act.Framework.Lookups.LogicalOperator).ToString() _
                    & ", (" & LeftParens(i) _
                    & "), (" & RightParens(i) _
                    & "), " & FieldName(i) _
                    & ", " & CType(SearchType(i), Act.Framework.Lookups.OperatorEnum).ToString() _
                    & ", " & FieldValue(i) & ")" & vbCrLf
            Next

            MsgBox("ACTGetContacts:  " & ex.Message & vbCrLf & "Error occurred while " & lText _
               & vbCrLf & lGenText & vbCrLf _
               & "There are " & lCriteria.Count & " criteria total." & vbCrLf _
               & ex.StackTrace)
        End Try


        Return Nothing
    End Function

    ''' <summary>
    ''' The conditions come from the first table of the XML, with columns read by position. Column 0
    ''' holds the left parens, 2 the field name, 3 the operator text, 4 the value, 5 the right
    ''' parens and 6 the joining word. The reader rejects DTDs and resolves no external resources,
    ''' so a document with a DOCTYPE throws.
    ''' </summary>
    Public Function ACTGetOpportunitiesXML(ByVal TheXML As String) As Act.Framework.Opportunities.OpportunityList

        Dim mySet As New DataSet
        Dim lSettings As New System.Xml.XmlReaderSettings
        lSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        lSettings.XmlResolver = Nothing
        mySet.ReadXml(System.Xml.XmlReader.Create(StringToStream(TheXML), lSettings))

        ' An XML string that yields no table throws here, and nothing in this function catches it.
        Dim dt As DataTable = mySet.Tables(0)

        'Create three string arrays
        Dim n As Integer = dt.Rows.Count
        ' With zero rows these become zero-length arrays, and the lookup runs with no criteria.
        Dim lFieldName(n - 1) As String
        Dim lFieldValue(n - 1) As Object
        Dim lLogOp(n - 1) As Act.Framework.Lookups.LogicalOperator
        Dim lSearchType(n - 1) As Act.Framework.Lookups.OperatorEnum
        Dim lLeftParens(n - 1) As Byte
        Dim lRightParens(n - 1) As Byte

        For i As Integer = 0 To n - 1
            Dim dr As DataRow = dt.Rows(i)

            lFieldName(i) = CStr(dr.Item(2))
            lFieldValue(i) = dr.Item(4)

            ' Matching is exact and case-sensitive, which is why some operators list two
            ' spellings. Text that matches no case leaves the element at the enum's default value.
            Select Case General.GStr(dr.Item(6))
                Case "And"
                    lLogOp(i) = Act.Framework.Lookups.LogicalOperator.And
                Case "Or"
                    lLogOp(i) = Act.Framework.Lookups.LogicalOperator.Or
                Case "End"
                    lLogOp(i) = Act.Framework.Lookups.LogicalOperator.EndParen
            End Select

            Select Case General.GStr(dr.Item(3))
                Case "Between"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.Between
                Case "Contains"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.Contains
                Case "Contains Data"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.HasData
                Case "Does Not Contain Data"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.DoesNotHaveData
                Case "Ends With"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.EndsWith
                Case "Equal To"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.EqualTo
                Case "Greater Than"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.GreaterThan
                Case "Greater Than Or Equal To", "Greater Than or Equal To"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.GreaterThanOrEqualTo
                Case "Less Than"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.LessThan
                Case "Less Than Or Equal To", "Less Than or Equal To"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.LessThanOrEqualTo
                Case "Not Equal To"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.NotEqualTo
                Case "On Or After", "On or After"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.OnOrAfter
                Case "On Or Before", "On or Before"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.OnOrBefore
                Case "Starts With"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.StartsWith
                Case "Within Last", "Within Last [days]"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.WithinLast
                Case "Within Next", "Within Next [days]"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.WithinNext
                Case "Older Than", "Older Than [days]"
                    lSearchType(i) = CType(15, Act.Framework.Lookups.OperatorEnum)
                Case "After Next", "After Next [days]"
                    lSearchType(i) = CType(16, Act.Framework.Lookups.OperatorEnum)
                Case "Month Equals"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.MonthEquals
                Case "Day Equals"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.DayEquals
                Case "Year Equals"
                    lSearchType(i) = Act.Framework.Lookups.OperatorEnum.YearEquals
            End Select

            ' The paren count is the length of the text, so "((" gives 2. A Byte holds at most
            ' 255, so longer text throws an overflow.
            lLeftParens(i) = CStr(dr.Item(0)).Length
            lRightParens(i) = CStr(dr.Item(5)).Length

        Next

        Dim rOpportunities As Act.Framework.Opportunities.OpportunityList
        rOpportunities = ACTGetOpportunities(lFieldName, lFieldValue, lLogOp, lSearchType, lLeftParens, lRightParens, Nothing)

        Return rOpportunities

    End Function

    ''' <summary>
    ''' A name containing both "Current" and "User" returns the current user. Otherwise the name
    ''' must equal a DisplayName exactly. With no match the result is Guid.Empty.
    ''' </summary>
    Public Function ACTGetRecordManagerID(ByVal RecordManagerName As String) As Guid
        If IsInStr(RecordManagerName, "Current") And IsInStr(RecordManagerName, "User") Then
            Return ACTFM.CurrentUser.ID
        Else
            For i As Integer = 0 To ACTFM.Users.Users.Length - 1
                If ACTFM.Users.Users(i).DisplayName = RecordManagerName Then Return ACTFM.Users.Users(i).ID
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Single field, ascending.
    ''' </summary>
    Public Function ACTGetSortCriteria(ByVal FieldName As String, _
                                  ByVal EntityType As String) As Act.Shared.Collections.SortCriteria()
        Dim vSortCriteria(0) As Act.Shared.Collections.SortCriteria
        vSortCriteria(0) = New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject(FieldName, EntityType, False, False), ComponentModel.ListSortDirection.Ascending)
        Return vSortCriteria
    End Function

    ''' <summary>
    ''' Single field, descending.
    ''' </summary>
    Public Function ACTGetSortCriteriaDesc(ByVal FieldName As String, _
                                ByVal EntityType As String) As Act.Shared.Collections.SortCriteria()
        Dim vSortCriteria(0) As Act.Shared.Collections.SortCriteria
        vSortCriteria(0) = New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject(FieldName, EntityType, False, False), ComponentModel.ListSortDirection.Descending)
        Return vSortCriteria
    End Function

    ''' <summary>
    ''' FieldName1 is the primary sort and FieldName2 breaks ties, both ascending.
    ''' </summary>
    Public Function ACTGetSortCriteria(ByVal FieldName1 As String, _
                                  ByVal FieldName2 As String, _
                                  ByVal EntityType As String) As Act.Shared.Collections.SortCriteria()
        Dim vSortCriteria(1) As Act.Shared.Collections.SortCriteria
        vSortCriteria(0) = New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject(FieldName1, EntityType, False, False), ComponentModel.ListSortDirection.Ascending)
        vSortCriteria(1) = New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject(FieldName2, EntityType, False, False), ComponentModel.ListSortDirection.Ascending)
        Return vSortCriteria
    End Function

    ''' <summary>
    ''' Sorts by FieldName1, then FieldName2, then FieldName3, all ascending.
    ''' </summary>
    Public Function ACTGetSortCriteria(ByVal FieldName1 As String, _
                                  ByVal FieldName2 As String, _
                                  ByVal FieldName3 As String, _
                                  ByVal EntityType As String) As Act.Shared.Collections.SortCriteria()
        Dim vSortCriteria(2) As Act.Shared.Collections.SortCriteria
        vSortCriteria(0) = New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject(FieldName1, EntityType, False, False), ComponentModel.ListSortDirection.Ascending)
        vSortCriteria(1) = New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject(FieldName2, EntityType, False, False), ComponentModel.ListSortDirection.Ascending)
        vSortCriteria(2) = New Act.Shared.Collections.SortCriteria(ACTGetDBFieldObject(FieldName3, EntityType, False, False), ComponentModel.ListSortDirection.Ascending)
        Return vSortCriteria
    End Function
End Module
