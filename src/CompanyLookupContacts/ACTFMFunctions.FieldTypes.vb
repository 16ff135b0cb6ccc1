' Maps .NET types or sample values onto the module's own FieldType enum, converts raw input into
' the value shape an Act.Framework field descriptor expects, and assigns a record manager to
' framework entities by username. The two FieldType helpers stand alone. GetDataAsTypeForField
' works in two stages: a pre-screen that turns empty or unusable input into Nothing, then a
' conversion chosen by the descriptor's numeric field-type code. Conversion failures are caught
' and come back as Nothing rather than as exceptions. SetRecordManager looks the user up through
' ACTGetUser and dispatches on the entity's runtime type name.
Imports Act.Framework.Database
Imports Act.Framework.MutableEntities
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups
Imports Act.Framework.Notes
Imports Act.Framework.Histories
Imports Act.Framework.Opportunities
Imports Act.Framework.Users

Partial Module ACTFMFunctions

    ''' <summary>
    ''' A module-level classification of values, separate from the framework's FieldDataType codes
    ''' used further down.
    ''' </summary>
    Public Enum FieldType
        [Character]
        [Number]
        [Decimal]
        [Date]
        [DateTime]
        [YesNo]
    End Enum

    Public Function GetFieldTypeForType(TheType As System.Type) As FieldType
        ' Matching is on the type's short Name, so System.Int32 arrives as "Int32" and yields
        ' Number. Any name not listed, such as Single or Byte, falls back to Character.
        Select Case TheType.Name.ToString
            Case "System.String", "String" : Return FieldType.Character
            Case "System.Integer", "Integer", "System.Int16", "System.Int32", "System.Int64", "Int16", "Int32", "Int64" : Return FieldType.Number
            Case "System.Double", "Double", "System.Decimal", "Decimal" : Return FieldType.Decimal
            Case "System.Date", "Date" : Return FieldType.Date
            Case "System.DateTime", "DateTime" : Return FieldType.DateTime
            Case "System.Boolean", "Boolean" : Return FieldType.YesNo
            Case Else : Return FieldType.Character
        End Select
    End Function

    Public Function GetFieldTypeForData(Data As Object) As FieldType
        ' Tests run in order and the first match wins. A Date whose time of day is zero is
        ' reported as Date, while one carrying a time falls through to the DateTime test, since
        ' Date and DateTime are the same .NET type. Nothing and unlisted types yield Character.
        If TypeOf (Data) Is String Then
            Return FieldType.Character
        ElseIf TypeOf (Data) Is Integer Then
            Return FieldType.Number
        ElseIf TypeOf (Data) Is Double Then
            Return FieldType.Decimal
        ElseIf TypeOf (Data) Is Date AndAlso CDate(Data).TimeOfDay = TimeSpan.Zero Then
            Return FieldType.Date
        ElseIf TypeOf (Data) Is DateTime Then
            Return FieldType.DateTime
        ElseIf TypeOf (Data) Is Boolean Then
            Return FieldType.YesNo
        Else
            Return FieldType.Character
        End If
    End Function

    ''' <summary>
    ''' Field is late-bound, so ACTFieldType and the descriptor casts resolve at run time. Every
    ''' step sits inside a Try, so the caller gets either a converted value or Nothing, never an
    ''' exception.
    ''' </summary>
    Public Function GetDataAsTypeForField(Field As Object, Data As Object) As Object
        Try
            Dim TestDate As Date
            ' This is the pre-screen. For every code except 0, 10, 12 and 13, Nothing, DBNull and
            ' empty strings return Nothing at once, so the casts in the second stage never see
            ' them.
            If Field.ACTFieldType <> CType(0, FieldDataType) And Field.ACTFieldType <> CType(10, FieldDataType) And Field.ACTFieldType <> CType(12, FieldDataType) And Field.ACTFieldType <> CType(13, FieldDataType) Then
                If Data Is Nothing Then Return Nothing
                If TypeOf (Data) Is DBNull Then Return Nothing
                If TypeOf (Data) Is String And Data = "" Then Return Nothing
                If TypeOf (Data) Is String And Data = String.Empty Then Return Nothing
            ElseIf Field.ACTFieldType = CType(10, FieldDataType) Or Field.ACTFieldType = CType(12, FieldDataType) Or Field.ACTFieldType = CType(13, FieldDataType) Then
                ' For codes 10, 12 and 13, only convertibility is checked here. A value that CType
                ' cannot turn into a Date ends the call with Nothing.
                Try
                    TestDate = CType(Data, Date)
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                If Field.ACTFieldType = CType(0, FieldDataType) Then
                    ' Code 0 returns straight from GBool, and a conversion failure becomes False
                    ' rather than Nothing.
                    Try
                        Return GBool(Data)
                    Catch ex As Exception
                        Return False
                    End Try
                ElseIf CType(Field, MutableEntityFieldDescriptor).ColumnName = "STATUSNUM" And CType(Field, MutableEntityFieldDescriptor).TableName = "TBL_OPPORTUNITY" Then
                    If IsInStr(GStr(Data), "Open") Then Return OpportunityStatus.Open
                    If IsInStr(GStr(Data), "Won") Then Return OpportunityStatus.Won
                    If IsInStr(GStr(Data), "Lost") Then Return OpportunityStatus.Lost
                    If IsInStr(GStr(Data), "Inactive") Then Return OpportunityStatus.Inactive
                Else
                    If Data Is Nothing Then Return Nothing
                    If TypeOf (Data) Is DBNull Then Return Nothing
                    If TypeOf (Data) Is String And Data = "" Then Return Nothing
                    If TypeOf (Data) Is String And Data = String.Empty Then Return Nothing
                End If
            End If
        Catch ex As Exception
        End Try
        ' Any exception raised in the pre-screen is swallowed, and control reaches this conversion
        ' stage with the original Data.
        Try
            Dim TestDate As Date
            Select Case Field.ACTFieldType
                Case CType(13, FieldDataType)
                    Try
                        TestDate = CType(Data, Date)
                        ' The And terms group before the Or, so a year above 2200 returns Nothing
                        ' on its own, as does the placeholder day matched by the And terms. Any
                        ' other date comes back as a Date. Codes 10 and 12 repeat this same rule.
                        If TestDate.Day = 1 And TestDate.Month = 1 And TestDate.Year = 1900 Or TestDate.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CType(Data, Date)
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case CType(1, FieldDataType)
                    Try
                        ' Every branch, including the Catch, returns GStr(Data), so code 1 always
                        ' yields GStr's result.
                        If CType(Field, MutableEntityFieldDescriptor).TableName = "VWT_OPPORTUNITY_STAGE_PROCESS" And CType(Field, MutableEntityFieldDescriptor).ColumnName = "PROCESS" Then
                            Return GStr(Data)
                        ElseIf CType(Field, MutableEntityFieldDescriptor).TableName = "VWT_OPPORTUNITY_STAGE_PROCESS" And CType(Field, MutableEntityFieldDescriptor).ColumnName = "STAGE" Then
                            Return GStr(Data)
                        Else
                            Return GStr(Data)
                        End If
                    Catch ex As Exception
                        Return GStr(Data)
                    End Try
                ' Codes 8 and 9 are cast to Decimal. A string that cannot be parsed throws, and
                ' the outer Catch turns that into Nothing.
                Case CType(8, FieldDataType)
                    Return CType(Data, Decimal)
                Case CType(10, FieldDataType)
                    Try
                        TestDate = CType(Data, Date)
                        If TestDate.Day = 1 And TestDate.Month = 1 And TestDate.Year = 1900 Or TestDate.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CType(Data, Date)
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case CType(12, FieldDataType)
                    Try
                        TestDate = CType(Data, Date)
                        If TestDate.Day = 1 And TestDate.Month = 1 And TestDate.Year = 1900 Or TestDate.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CType(Data, Date)
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case CType(9, FieldDataType)
                    Return CType(Data, Decimal)
                Case CType(16, FieldDataType)
                    Return GStr(Data)
                Case CType(2, FieldDataType)
                    Return GStr(Data)
                Case CType(3, FieldDataType)
                    Return GStr(Data)
                Case CType(5, FieldDataType)
                    Return GStr(Data)
                Case CType(7, FieldDataType)
                    Try
                        ' The status checks run in the order Open, Won, Lost, Inactive, and the
                        ' first IsInStr hit wins. If none hits, the Select ends without a return
                        ' and the call reaches the final Nothing. Other code-7 fields, or a failed
                        ' descriptor cast, go through CType to Integer.
                        If CType(Field, MutableEntityFieldDescriptor).ColumnName = "STATUSNUM" And CType(Field, MutableEntityFieldDescriptor).TableName = "TBL_OPPORTUNITY" Then
                            If IsInStr(GStr(Data), "Open") Then Return OpportunityStatus.Open
                            If IsInStr(GStr(Data), "Won") Then Return OpportunityStatus.Won
                            If IsInStr(GStr(Data), "Lost") Then Return OpportunityStatus.Lost
                            If IsInStr(GStr(Data), "Inactive") Then Return OpportunityStatus.Inactive
                        Else
                            Return CType(Data, Integer)
                        End If
                    Catch ex As Exception
                        Return CType(Data, Integer)
                    End Try
                Case CType(17, FieldDataType)
                    Return GStr(Data)
                Case CType(11, FieldDataType)
                    ' Code 11 is cast to Date without the placeholder and range check applied to
                    ' codes 10, 12 and 13.
                    Return CType(Data, Date)
                Case CType(4, FieldDataType)
                    Return GStr(Data)
                Case CType(6, FieldDataType)
                    Return GStr(Data)
                Case CType(0, FieldDataType)
                    Return GBool(Data)
                ' Unlisted codes are passed through GStr.
                Case Else
                    Return GStr(Data)
            End Select
        Catch ex As Exception
            ' A failed cast in any case without its own Catch ends here as Nothing.
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The user is looked up before dispatch, so the lookup runs even when the type matches no
    ''' case, and an unmatched object is left unchanged. Matching uses the upper-cased runtime class
    ''' name, so a subclass with a different name is not matched.
    ''' </summary>
    Public Sub SetRecordManager(ByRef ACTObject As Object, ByVal Username As String)
        Dim ObjectType As String = UCase(ACTObject.GetType().Name.ToString)
        Dim TheUser As User = ACTGetUser(Username)
        Select Case ObjectType
            Case "CONTACT"
                Dim RecordContact As Contact = CType(ACTObject, Contact)
                RecordContact.SetRecordManager(TheUser)
            Case "COMPANY"
                Dim RecordCompany As Company = CType(ACTObject, Company)
                RecordCompany.SetRecordManager(TheUser)
            Case "GROUP"
                Dim RecordGroup As Group = CType(ACTObject, Group)
                RecordGroup.SetRecordManager(TheUser)
            Case "NOTE"
                Dim RecordNote As Note = CType(ACTObject, Note)
                ' Notes and histories store the user's ID in ManageUserID instead of calling
                ' SetRecordManager.
                RecordNote.ManageUserID = TheUser.ID
            Case "HISTORY"
                Dim RecordHistory As History = CType(ACTObject, History)
                RecordHistory.ManageUserID = TheUser.ID
            Case "OPPORTUNITY"
                Dim RecordOpportunity As Opportunity = CType(ACTObject, Opportunity)
                ' SetManager with ACTFM.Features is tried first. If it throws, SetRecordManager is
                ' tried instead, and a second failure is swallowed, so the opportunity may be left
                ' without a new manager.
                Try
                    RecordOpportunity.SetManager(TheUser, ACTFM.Features)
                Catch ex As Exception
                    Try
                        RecordOpportunity.SetRecordManager(TheUser)
                    Catch ex1 As Exception
                    End Try
                End Try
        End Select
    End Sub

End Module
