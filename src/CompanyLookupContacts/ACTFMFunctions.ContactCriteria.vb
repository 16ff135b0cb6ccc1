' Builds Act! lookup criteria from parallel arrays that give the field, value, joiner, operator
' and parenthesis counts, and either runs them as a contact lookup or returns them. ACTGetContacts
' and ACTGetContactsCriteria take each criterion through the same steps: resolve a criteria
' column, normalise the value for the field type, then build a Criteria unless no column was found
' or the value was marked to skip. ACTGetContactsXML reads the same six pieces from rows of an XML
' table and passes them to ACTGetContacts. Both array-based functions write some normalised values
' back into the caller's FieldValue and SearchType arrays, and they report failures in a message
' box instead of to the caller.
Imports Act.Framework.Lookups
Imports Act.Framework.Contacts
Imports Act.Shared.Collections



Partial Module ACTFMFunctions


#Region "Lookup Functions"

    ''' <summary>
    ''' Runs a contact lookup from the criteria described by the parallel arrays, indexed from 0 to
    ''' FieldName.Length - 1, so every other array must be at least that long. Entries whose column
    ''' can't be found, or whose value is skipped, stay Nothing in the criteria array given to the
    ''' lookup. On any exception it shows the details and returns Nothing, and the exception reaches
    ''' the caller only if the message box itself fails.
    ''' </summary>
    Public Function ACTGetContacts(ByVal FieldName() As String, ByVal FieldValue() As Object, ByVal JoiningOperator() As LogicalOperator, ByVal SearchType() As OperatorEnum, ByVal LeftParens() As Byte, ByVal RightParens() As Byte, Optional ByVal SortCriteria() As SortCriteria = Nothing) As Act.Framework.Contacts.ContactList

        ' lStep names the current stage so the error message can say where the failure happened.
        Dim lStep As String = "Dimming Everything"
        Dim lColumn As CriteriaColumn = Nothing
        Dim I As Integer
        ' One slot per field name, and any slot that is never set stays Nothing.
        Dim lCriteria(FieldName.Length - 1) As Criteria
        Dim sCriteria As String = ""

        Try

            'For each criteria name value pair (FieldName(), FieldValue(), and corresponding values
            '   in JoiningOperator(), SearchType(), LeftParens(), and RightParens())...
            lStep = "Doing the for i = 0 stuff"
            For I = 0 To FieldName.Length - 1
                ' Each criterion finds its own column; none is carried over from the one before.
                lColumn = Nothing

                'Get the DB field name for the specific field
                lStep = "Getting MyFieldName and MyTableName for passed value:  " & GStr(FieldName(I))
                ' A blank field name abandons the whole lookup and returns Nothing, even if
                ' earlier criteria were already built.
                If Trim(GStr(FieldName(I))) = "" Then
                    Return Nothing
                End If

                ' Guid values are turned into strings, and because the array is a reference type
                ' this also changes the caller's FieldValue array.
                If FieldValue(I) IsNot Nothing AndAlso FieldValue(I).GetType Is GetType(System.Guid) Then
                    FieldValue(I) = GStr(FieldValue(I))
                End If

                Dim MyValue As Object
                ' Names that contain "Secondary " anywhere or start with "Any " are looked up
                ' among the secondary lookup columns instead of the contact field descriptors.
                If Not (IsInStr(GStr(FieldName(I)), "Secondary ") Or Mid(GStr(FieldName(I)), 1, 4) = "Any ") Then
                    Dim MyFieldName As String
                    Dim MyTableName As String
                    Dim cField As ContactFieldDescriptor
                    ' The column is taken from the field descriptor when one is found, and only if
                    ' that gives nothing is it looked up by database table and field name.
                    cField = ACTGetDBFieldObject(GStr(FieldName(I)), "Contact", False, True)
                    If cField IsNot Nothing Then
                        lColumn = ACTFM.Lookups.GetCriteriaColumn(cField)
                    End If

                    If lColumn Is Nothing Then
                        MyFieldName = GStr(ACTGetDBFieldName(FieldName(I), "Contact", True, False, False))
                        MyTableName = GStr(ACTGetDBTableName(FieldName(I), "Contact", True, False, False))
                        lStep = "Getting cColumn for " & MyTableName & "." & MyFieldName
                        'set the lColumn
                        lColumn = ACTFM.Lookups.GetCriteriaColumn(MyTableName, MyFieldName, True)
                    End If
                    'set the lCriteria
                    lStep = "Setting lCriteria(" & I & ")"

                    ' Operators that only test whether data is present take ValueEnum.Empty and
                    ' ignore whatever value was passed.
                    If SearchType(I) = OperatorEnum.ContainsData Or SearchType(I) = OperatorEnum.DoesnotContainData Then
                        MyValue = ValueEnum.Empty
                    Else
                        ' A blank value with any other operator turns the criterion into a test
                        ' for an empty field: EqualTo with "" becomes DoesnotContainData with
                        ' ValueEnum.Empty. ContainsData was already excluded above, so the
                        ' operator is always replaced here, and the change is written into the
                        ' caller's SearchType array.
                        If GStr(FieldValue(I)).Trim.Length = 0 Then
                            MyValue = ValueEnum.Empty
                            If SearchType(I) <> OperatorEnum.ContainsData Then
                                SearchType(I) = OperatorEnum.DoesnotContainData
                            End If
                        Else
                            ' Without a descriptor the field type is unknown, so the value is
                            ' marked "[SKIPME]" and no criterion is built for this entry, even
                            ' when a column was found by name.
                            If cField Is Nothing Then
                                MyValue = "[SKIPME]"
                            Else
                                Select Case cField.ACTFieldType
                                    Case Is = Act.Framework.Database.FieldDataType.Boolean
                                        ' Boolean fields compare against ValueEnum.Yes or No, with
                                        ' GBool deciding which, and the result is also written
                                        ' back into FieldValue.
                                        If GBool(FieldValue(I)) Then
                                            MyValue = ValueEnum.Yes
                                        Else
                                            MyValue = ValueEnum.No
                                        End If
                                        Try

                                            FieldValue(I) = MyValue

                                        Catch ex As Exception
                                        End Try

                                    Case Is = Act.Framework.Database.FieldDataType.Date, Act.Framework.Database.FieldDataType.DateTime
                                        ' Both tests check for Date, so any Date value is
                                        ' formatted with ToString. Other values are cut to the
                                        ' column's length when it is positive: a 12-character
                                        ' string against a column of length 10 keeps its first 10
                                        ' characters.
                                        If TypeOf (FieldValue(I)) Is Date Or TypeOf (FieldValue(I)) Is Date Then
                                            MyValue = CDate(FieldValue(I)).ToString
                                        ElseIf (TypeOf (FieldValue(I)) Is String) Then
                                            If lColumn.Column.Length > 0 Then
                                                MyValue = Mid(FieldValue(I), 1, lColumn.Column.Length)
                                            Else
                                                MyValue = CStr(FieldValue(I))
                                            End If
                                        ElseIf lColumn.Column.Length > 0 Then
                                            MyValue = Mid(FieldValue(I), 1, lColumn.Column.Length)
                                        Else
                                            MyValue = GStr(FieldValue(I))
                                        End If
                                    ' Other field types pass the value on as a string, without
                                    ' cutting it.
                                    Case Else
                                        MyValue = GStr(FieldValue(I))
                                End Select
                            End If
                        End If
                    End If
                Else
                    Dim cLookupList() As CriteriaColumn
                    Dim I2 As Integer
                    ' The secondary columns are matched against the given name without regard to
                    ' case, by display name or by column name, and the first match wins. If none
                    ' matches, lColumn stays Nothing and the entry is skipped.
                    cLookupList = ACTGetSecondaryLookupFields()
                    For I2 = 0 To cLookupList.Length - 1
                        If cLookupList(I2).DisplayName.ToString.ToUpper = FieldName(I).ToUpper Or cLookupList(I2).Column.Name.ToUpper = FieldName(I).ToUpper Then
                            lColumn = cLookupList(I2)
                            Exit For
                        End If
                    Next
                    ' Secondary and Any fields pass the value as a string, with no empty-value or
                    ' field-type handling.
                    MyValue = GStr(FieldValue(I))
                End If

                ' The joiner, parentheses and operator come from the caller's arrays at the same
                ' index, including any operator rewritten above for a blank value.
                If lColumn IsNot Nothing AndAlso GStr(MyValue) <> "[SKIPME]" Then
                    lCriteria(I) = New Criteria(JoiningOperator(I), _
                                        LeftParens(I), _
                                        RightParens(I), _
                                        lColumn, _
                                        SearchType(I), _
                                        MyValue)
                End If
            Next
            Try
                ' The last criterion built must not carry an And/Or joiner. The Try absorbs the
                ' case where no criterion was built.
                lCriteria.Last(Function(c) c IsNot Nothing).LogicalOperator = 0
            Catch ex As Exception
            End Try
            Dim cLookup As ContactLookup
            Dim cList As ContactList
            lStep = "Creating cLookup"

            ' The array may still hold Nothing slots for skipped entries and is passed to the
            ' lookup as it was built.
            cLookup = ACTFM.Lookups.LookupContactsReplace(lCriteria, True, True)
            lStep = "Getting cList"

            ' The caller's sort order is applied when one is given, and otherwise no sort criteria
            ' are passed.
            If SortCriteria IsNot Nothing Then
                cList = cLookup.GetContacts(SortCriteria)
            Else
                cList = cLookup.GetContacts(Nothing)
            End If

            ' Builds a readable listing of every criterion from the inputs, showing the FieldValue
            ' and SearchType entries as they were rewritten above.
            For I = 0 To lCriteria.Length - 1
                sCriteria &= "Criteria(" & I & ") = New Criteria(" & JoiningOperator(I).ToString & ", (" &
                        LeftParens(I) & "), (" & RightParens(I) & "), " & FieldName(I) & ", " &
                        SearchType(I).ToString & ", " & FieldValue(I) & ")" & vbCrLf
            Next
            Return cList

        Catch ex As Exception

            ' The listing is rebuilt from the input arrays so the message shows every entry,
            ' including those that never became criteria. It reads each array up to FieldName's
            ' length.
            For I = 0 To lCriteria.Length - 1
                sCriteria &= "Criteria(" & I & ") = New Criteria(" & JoiningOperator(I).ToString & ", (" &
                                LeftParens(I) & "), (" & RightParens(I) & "), " & FieldName(I) & ", " &
                                SearchType(I).ToString & ", " & FieldValue(I) & ")" & vbCrLf
            Next
            ' If showing the message fails, the original exception is rethrown, and otherwise the
            ' function ends with no Return and so yields Nothing.
            Try
                MsgBox("ACTGetContacts:  " & ex.Message & vbCrLf & "Error occurred while " & lStep & vbCrLf & sCriteria & vbCrLf & "There are " & lCriteria.Length & " criteria total." & vbCrLf & ex.StackTrace)
            Catch ex2 As Exception
                Throw ex
            End Try

        End Try
    End Function

    ''' <summary>
    ''' Builds the same criteria as ACTGetContacts but returns the array instead of running a
    ''' lookup. It differs in two ways: Guid values are not converted, and the value cutting that
    ''' ACTGetContacts applies only to date fields applies here to every field that isn't Boolean.
    ''' </summary>
    Public Function ACTGetContactsCriteria(ByVal FieldName() As String, ByVal FieldValue() As Object, ByVal JoiningOperator() As LogicalOperator, ByVal SearchType() As OperatorEnum, ByVal LeftParens() As Byte, ByVal RightParens() As Byte, Optional ByVal SortCriteria() As Act.Shared.Collections.SortCriteria = Nothing) As Criteria()

        Dim lStep As String = "Dimming Everything"
        Dim lColumn As CriteriaColumn = Nothing
        Dim I As Integer
        Dim lCriteria(FieldName.Length - 1) As Criteria
        Dim sCriteria As String = ""

        Try

            'For each criteria name value pair (FieldName(), FieldValue(), and corresponding values
            '   in JoiningOperator(), SearchType(), LeftParens(), and RightParens())...
            lStep = "Doing the for i = 0 stuff"
            For I = 0 To FieldName.Length - 1
                ' Each criterion finds its own column; none is carried over from the one before.
                lColumn = Nothing

                'Get the DB field name for the specific field
                lStep = "Getting MyFieldName and MyTableName for passed value:  " & GStr(FieldName(I))
                If Trim(GStr(FieldName(I))) = "" Then
                    Return Nothing
                End If

                Dim MyValue As Object
                If Not (IsInStr(GStr(FieldName(I)), "Secondary ") Or Mid(GStr(FieldName(I)), 1, 4) = "Any ") Then
                    Dim MyFieldName As String
                    Dim MyTableName As String
                    Dim cField As ContactFieldDescriptor
                    cField = ACTGetDBFieldObject(GStr(FieldName(I)), "Contact", False, True)
                    If cField IsNot Nothing Then
                        lColumn = ACTFM.Lookups.GetCriteriaColumn(cField)
                    End If

                    If lColumn Is Nothing Then
                        MyFieldName = GStr(ACTGetDBFieldName(FieldName(I), "Contact", True, False, False))
                        MyTableName = GStr(ACTGetDBTableName(FieldName(I), "Contact", True, False, False))
                        lStep = "Getting cColumn for " & MyTableName & "." & MyFieldName
                        'set the lColumn
                        lColumn = ACTFM.Lookups.GetCriteriaColumn(MyTableName, MyFieldName, True)
                    End If
                    'set the lCriteria
                    lStep = "Setting lCriteria(" & I & ")"

                    If SearchType(I) = OperatorEnum.ContainsData Or SearchType(I) = OperatorEnum.DoesnotContainData Then
                        MyValue = ValueEnum.Empty
                    Else
                        ' As in ACTGetContacts, a blank value makes this a DoesnotContainData test
                        ' with ValueEnum.Empty and changes the caller's SearchType entry.
                        If GStr(FieldValue(I)).Trim.Length = 0 Then
                            MyValue = ValueEnum.Empty
                            If SearchType(I) <> OperatorEnum.ContainsData Then
                                SearchType(I) = OperatorEnum.DoesnotContainData
                            End If
                        Else
                            If cField Is Nothing Then
                                MyValue = "[SKIPME]"
                            Else
                                Select Case cField.ACTFieldType
                                    Case Is = Act.Framework.Database.FieldDataType.Boolean
                                        If GBool(FieldValue(I)) Then
                                            MyValue = ValueEnum.Yes
                                        Else
                                            MyValue = ValueEnum.No
                                        End If
                                        Try

                                            FieldValue(I) = MyValue

                                        Catch ex As Exception
                                        End Try

                                    ' Every field type other than Boolean goes through this
                                    ' branch, so a string longer than a positive column length is
                                    ' cut to that length whatever the field's type.
                                    Case Else
                                        If TypeOf (FieldValue(I)) Is Date Or TypeOf (FieldValue(I)) Is Date Then
                                            MyValue = CDate(FieldValue(I)).ToString
                                        ElseIf (TypeOf (FieldValue(I)) Is String) Then
                                            If lColumn.Column.Length > 0 Then
                                                MyValue = Mid(FieldValue(I), 1, lColumn.Column.Length)
                                            Else
                                                MyValue = CStr(FieldValue(I))
                                            End If
                                        ElseIf lColumn.Column.Length > 0 Then
                                            MyValue = Mid(FieldValue(I), 1, lColumn.Column.Length)
                                        Else
                                            MyValue = GStr(FieldValue(I))
                                        End If
                                End Select
                            End If
                        End If
                    End If
                Else
                    Dim cLookupList() As CriteriaColumn
                    Dim I2 As Integer
                    cLookupList = ACTGetSecondaryLookupFields()
                    For I2 = 0 To cLookupList.Length - 1
                        If cLookupList(I2).DisplayName.ToString.ToUpper = FieldName(I).ToUpper Or cLookupList(I2).Column.Name.ToUpper = FieldName(I).ToUpper Then
                            lColumn = cLookupList(I2)
                            Exit For
                        End If
                    Next
                    MyValue = GStr(FieldValue(I))
                End If


                ' As in ACTGetContacts, a criterion is only built when a column was found and
                ' the value was not marked to be skipped.
                If lColumn IsNot Nothing AndAlso GStr(MyValue) <> "[SKIPME]" Then
                    lCriteria(I) = New Criteria(JoiningOperator(I), _
                                        LeftParens(I), _
                                        RightParens(I), _
                                        lColumn, _
                                        SearchType(I), _
                                        MyValue)
                End If
            Next
            Try
                ' Clears the joiner on the last criterion built. When none was built the exception
                ' is swallowed and the array is returned as it is.
                lCriteria.Last(Function(c) c IsNot Nothing).LogicalOperator = 0
            Catch ex As Exception

            End Try

            ' Slots for skipped entries remain Nothing in the returned array, so callers must
            ' allow for them.
            Return lCriteria

        Catch ex As Exception

            For I = 0 To lCriteria.Length - 1
                sCriteria &= "Criteria(" & I & ") = New Criteria(" & JoiningOperator(I).ToString & ", (" &
                                LeftParens(I) & "), (" & RightParens(I) & "), " & FieldName(I) & ", " &
                                SearchType(I).ToString & ", " & FieldValue(I) & ")" & vbCrLf
            Next
            ' After the message is shown, Nothing is returned. If the message box fails, the
            ' original exception is rethrown.
            Try
                MsgBox("ACTGetContacts:  " & ex.Message & vbCrLf & "Error occurred while " & lStep & vbCrLf & sCriteria & vbCrLf & "There are " & lCriteria.Length & " criteria total." & vbCrLf & ex.StackTrace)
            Catch ex2 As Exception
                Throw ex
            End Try

            Return Nothing

        End Try
    End Function



#End Region

    ''' <summary>
    ''' Runs a contact lookup described by XML. Each row of the first table in the parsed data set
    ''' is one criterion, read by column position, and the rows are passed on in order with no sort
    ''' criteria.
    ''' </summary>
    Public Function ACTGetContactsXML(ByVal TheXML As String) As Act.Framework.Contacts.ContactList
        Dim myDS As New DataSet
        Dim xmlSettings As New System.Xml.XmlReaderSettings
        ' DTDs are skipped and no resolver is set, so external resources referenced in the XML are
        ' not fetched.
        xmlSettings.DtdProcessing = System.Xml.DtdProcessing.Ignore
        xmlSettings.XmlResolver = Nothing
        myDS.ReadXml(System.Xml.XmlReader.Create(GENERAL.StringToStream(TheXML), xmlSettings))
        Dim myDT As System.Data.DataTable = myDS.Tables(0)
        ' ColCount is the number of rows, one per criterion, and with no rows every array has
        ' length zero.
        Dim ColCount As Integer = myDT.Rows.Count
        Dim arrFieldNames(ColCount - 1) As String
        Dim arrFieldTexts(ColCount - 1) As Object
        Dim arrFieldAndOrs(ColCount - 1) As LogicalOperator
        Dim arrCriteria(ColCount - 1) As Act.Framework.Lookups.OperatorEnum
        Dim arrLeftParens(ColCount - 1) As Byte
        Dim arrRightParens(ColCount - 1) As Byte
        For iRow As Integer = 0 To ColCount - 1
            Dim CurrentRow As System.Data.DataRow = myDT.Rows(iRow)
            ' Column 2 holds the field name, column 4 the value, column 3 the operator text and
            ' column 6 the joiner.
            Dim myString As String = CurrentRow.Item(2)
            arrFieldNames(iRow) = myString

            arrFieldTexts(iRow) = CurrentRow.Item(4)

            ' "End" marks the last criterion with no joiner. A joiner text that matches none of
            ' these cases leaves LogicalOperator's default value in place.
            Select Case CurrentRow.Item(6)
                Case Is = "And"
                    arrFieldAndOrs(iRow) = LogicalOperator.And
                Case Is = "Or"
                    arrFieldAndOrs(iRow) = LogicalOperator.Or
                Case Is = "End"
                    arrFieldAndOrs(iRow) = LogicalOperator.None
            End Select
            ' Operator texts are matched exactly, and both capitalisations are accepted for
            ' several of them. A text that matches nothing leaves the entry at OperatorEnum's
            ' default value.
            Select Case CurrentRow.Item(3)
                Case Is = "Between"
                    arrCriteria(iRow) = OperatorEnum.Between
                Case Is = "Contains"
                    arrCriteria(iRow) = OperatorEnum.Contains
                Case Is = "Contains Data"
                    arrCriteria(iRow) = OperatorEnum.ContainsData
                Case Is = "Does Not Contain Data"
                    arrCriteria(iRow) = OperatorEnum.DoesnotContainData
                Case Is = "Ends With"
                    arrCriteria(iRow) = OperatorEnum.EndsWith
                Case Is = "Equal To"
                    arrCriteria(iRow) = OperatorEnum.EqualTo
                Case Is = "Greater Than"
                    arrCriteria(iRow) = OperatorEnum.GreaterThan
                Case "Greater Than Or Equal To", "Greater Than or Equal To"
                    arrCriteria(iRow) = OperatorEnum.GreaterThanorEqualTo
                Case Is = "Less Than"
                    arrCriteria(iRow) = OperatorEnum.LessThan
                Case "Less Than Or Equal To", "Less Than or Equal To"
                    arrCriteria(iRow) = OperatorEnum.LessThanorEqualTo
                Case Is = "Not Equal To"
                    arrCriteria(iRow) = OperatorEnum.NotEqualTo
                Case "On Or After", "On or After"
                    arrCriteria(iRow) = OperatorEnum.OnOrAfter
                Case "On Or Before", "On or Before"
                    arrCriteria(iRow) = OperatorEnum.OnOrBefore
                Case Is = "Starts With"
                    arrCriteria(iRow) = OperatorEnum.StartsWith
                Case "Within Last", "Within Last [days]"
                    arrCriteria(iRow) = OperatorEnum.WithinLast
                Case "Within Next", "Within Next [days]"
                    arrCriteria(iRow) = OperatorEnum.WithinNext
                Case "Older Than", "Older Than [days]"
                    arrCriteria(iRow) = OperatorEnum.Older
                Case "After Next", "After Next [days]"
                    arrCriteria(iRow) = OperatorEnum.After
                Case Is = "Month Equals"
                    arrCriteria(iRow) = OperatorEnum.Month
                Case Is = "Day Equals"
                    arrCriteria(iRow) = OperatorEnum.Day
                Case Is = "Year Equals"
                    arrCriteria(iRow) = OperatorEnum.Year
            End Select

            ' Parentheses are counted by the length of the text in columns 0 and 5, so "((" gives
            ' 2.
            arrLeftParens(iRow) = CStr(CurrentRow.Item(0)).Length
            arrRightParens(iRow) = CStr(CurrentRow.Item(5)).Length
        Next
        ' The arrays are passed on in row order, so ACTGetContacts may rewrite their values and
        ' operators as it does for any caller.
        Return ACTGetContacts(arrFieldNames, arrFieldTexts, arrFieldAndOrs, arrCriteria, arrLeftParens, arrRightParens)
    End Function
End Module
