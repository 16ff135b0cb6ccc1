' Reads field values and field lengths for entity records, going to the database's own schema
' catalogue first and to the framework API second. GetDataNow finds a field's table and column
' through TBL_SYSTABLE, TBL_SYSCOLUMN and the entity-to-table links. It follows any redirection to
' a real storage table and reads one value keyed by the record's ID; if that read fails or finds
' nothing, it asks the field descriptor instead. ACTGetFieldLength takes a size from the API's
' field descriptors and falls back to the catalogue's LENGTH column, while GetTypeForField maps
' field-type codes to .NET types. The methods share the module's connection string and ACTFM
' session.
Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Contacts
Imports ActFramework = Act.Framework
Imports Act.Framework.Database

Partial Module ACTFMFunctions

#Region "Get field data"

    ''' <summary>
    ''' Gets data from the database rather than going through the object
    ''' </summary>
    ''' <param name="ACTObject">Relevant DCL-entity</param>
    ''' <param name="FieldName">Name of field required</param>
    ''' <param name="Silent">No Interaction/Error messages if True</param>
    ''' <returns>Returns string</returns>
    ''' <remarks></remarks>
    Function GetDataNow(ByVal ACTObject As Object, ByVal FieldName As String, Optional ByVal Silent As Boolean = False, Optional ByVal SkipID As Boolean = False, Optional ByVal ReturnString As Boolean = True) As Object
        ' thisStep is updated before each stage so that the outer error message names the stage
        ' that failed.
        Dim thisStep As String = ""

        Try

            thisStep = "Getting the Start DateTime"
            Dim dtmStart As DateTime = Now()

            thisStep = "Getting the ObjectType"
            ' The runtime class name, upper-cased, chooses the entity branch below; for example, a
            ' class named Contact gives "CONTACT".
            Dim strObjectType As String = UCase(ACTObject.GetType.Name.ToString)

            thisStep = "Creating the ACTField"
            Dim MyField As New ACTField(FieldName, ACTObject)

            ' Unless SkipID is set, a request for "ID" in any case returns the record's identifier
            ' as text at once, ignoring ReturnString and skipping the database. Activities expose
            ' it as ActivityID and every other type as ID.
            If Not SkipID Then
                thisStep = "Checking if we want the ID"
                If UCase(FieldName) = "ID" Then
                    Select Case strObjectType
                        Case "CONTACT"
                            Return ACTObject.ID.ToString
                        Case "COMPANY"
                            Return ACTObject.ID.ToString
                        Case "GROUP"
                            Return ACTObject.ID.ToString
                        Case "ACTIVITY"
                            Return ACTObject.ActivityID.ToString
                        Case "NOTE"
                            Return ACTObject.ID.ToString
                        Case "HISTORY"
                            Return ACTObject.ID.ToString
                        Case "OPPORTUNITY"
                            Return ACTObject.ID.ToString
                        Case "PRODUCT", "OPPORTUNITYPRODUCT"
                            Return ACTObject.ID.ToString
                        Case Else
                            Return ACTObject.ID.ToString
                    End Select
                End If
            End If

            ' strLinkMstrTbl receives the name of the key column that ties a data row to the
            ' record, and strLinkMstrCol receives this record's ID. An unlisted type such as ABC
            ' gives the column ABCID.
            Dim strLinkMstrTbl As String = ""
            Dim strLinkMstrCol As String = ""

            Select Case strObjectType
                Case "CONTACT"
                    strLinkMstrTbl = "CONTACTID"
                    strLinkMstrCol = ACTObject.ID.ToString
                Case "COMPANY"
                    strLinkMstrTbl = "COMPANYID"
                    strLinkMstrCol = ACTObject.ID.ToString
                Case "GROUP"
                    strLinkMstrTbl = "GROUPID"
                    strLinkMstrCol = ACTObject.ID.ToString
                Case "ACTIVITY"
                    strLinkMstrTbl = "ACTIVITYID"
                    strLinkMstrCol = ACTObject.ActivityID.ToString
                Case "NOTE"
                    strLinkMstrTbl = "NOTEID"
                    strLinkMstrCol = ACTObject.ID.ToString
                Case "HISTORY"
                    strLinkMstrTbl = "HISTORYID"
                    strLinkMstrCol = ACTObject.ID.ToString
                Case "OPPORTUNITY"
                    strLinkMstrTbl = "OPPORTUNITYID"
                    strLinkMstrCol = ACTObject.ID.ToString
                Case "PRODUCT", "OPPORTUNITYPRODUCT"
                    strLinkMstrTbl = "PRODUCTID"
                    strLinkMstrCol = ACTObject.ID.ToString
                Case Else
                    strLinkMstrTbl = strObjectType & "ID"
                    strLinkMstrCol = ACTObject.ID.ToString
            End Select

            thisStep = "Running CheckField"
            ' Only a field accepted by CheckField is read; otherwise execution falls through to
            ' return Nothing.
            If CheckField(MyField) Then

                thisStep = "Trying to get the field"
                MyField = GetField(MyField)

                thisStep = "Setting val to MyField.Field.GetValue(ACTObject)"
                ' val is the API-side field object kept as a fallback reader; it is used only when
                ' the direct SQL read fails or yields nothing.
                Dim val As Object = ACTGetDBFieldObject(MyField.DisplayName, MyField.RequestedObjectType, False, False)

                Dim strTbl As String = ""
                Dim strCol As String = ""
                Dim strRealTbl As String = ""
                Dim strRealCol As String = ""
                Dim strRealLnkCol As String = ""
                Dim strRealTypeID As String = ""
                Dim strRealTypeCol As String = ""

                ' The connection is opened inside the inner Try, so a connection failure also
                ' falls back to val.
                Dim sqlCon As New SqlConnection(GetConnectionString)
                Dim oReturn As Object = Nothing
                Dim strLinkField As String = ""

                Try

                    sqlCon.Open()

                    ' The table and column are matched by the field's display name, limited to
                    ' tables linked to the entity whose NAME equals the upper-cased type name.
                    ' Single quotes are doubled so that names containing apostrophes still match,
                    ' and ExecuteScalar keeps only the first row's first column.
                    strTbl = General.GStr(New SqlCommand("SELECT TABLENAME FROM TBL_SYSTABLE WHERE TABLEID IN (SELECT TABLEID FROM TBL_SYSCOLUMN WHERE DISPLAYNAME = '" & MyField.DisplayName.Replace("'", "''") & "' AND TABLEID IN (SELECT TABLEID FROM TBL_SYSENTITY_SYSTABLE INNER JOIN TBL_SYSENTITY ON TBL_SYSENTITY_SYSTABLE.ENTITYID = TBL_SYSENTITY.ENTITYID WHERE TBL_SYSENTITY.NAME = '" & strObjectType.Replace("'", "''") & "'))", sqlCon).ExecuteScalar)
                    strCol = General.GStr(New SqlCommand("SELECT COLUMNNAME FROM TBL_SYSCOLUMN WHERE DISPLAYNAME = '" & MyField.DisplayName.Replace("'", "''") & "' AND TABLEID IN (SELECT TABLEID FROM TBL_SYSENTITY_SYSTABLE INNER JOIN TBL_SYSENTITY ON TBL_SYSENTITY_SYSTABLE.ENTITYID = TBL_SYSENTITY.ENTITYID WHERE TBL_SYSENTITY.NAME = '" & strObjectType.Replace("'", "''") & "')", sqlCon).ExecuteScalar)

                    ' When the catalogue has no match, the descriptor's own table and column names
                    ' are used instead, with "DBO." and square brackets removed so that they
                    ' compare with catalogue names.
                    If General.GStr(strTbl).Trim.Length = 0 And General.GStr(strCol).Trim.Length = 0 And General.GStr(MyField.TableName).Trim.Length > 0 And General.GStr(MyField.ColumnName).Trim.Length > 0 Then
                        strTbl = MyField.TableName.Replace("DBO.", "").Replace("[", "").Replace("]", "")
                        strCol = MyField.ColumnName.Replace("[", "").Replace("]", "")
                    End If

                    ' The table's TABLEID leads to the column's REF_REALCOLUMN, which when set
                    ' names the place the value is really stored, in owner.table.column form.
                    strRealTbl = General.GStr(New SqlCommand("SELECT TABLEID FROM TBL_SYSTABLE WHERE TABLENAME = '" & strTbl.Replace("'", "''") & "'", sqlCon).ExecuteScalar)
                    strRealCol = General.GStr(New SqlCommand("SELECT REF_REALCOLUMN FROM TBL_SYSCOLUMN WHERE TABLEID = '" & strRealTbl.Replace("'", "''") & "' AND COLUMNNAME = '" & strCol.Replace("'", "''") & "'", sqlCon).ExecuteScalar)

                    strRealCol = strRealCol.Replace("dbo.", "")

                    ' The text is split at its first dot, so "dbo.TBL_X.COL" becomes "TBL_X.COL",
                    ' with strRealLnkCol "COL" and strRealCol "TBL_X". Without a dot,
                    ' strRealLnkCol keeps the whole text and strRealCol becomes empty.
                    strRealLnkCol = Mid(strRealCol, InStr(strRealCol, ".", CompareMethod.Binary) + 1, Len(strRealCol))
                    strRealCol = Mid(strRealCol, 1, InStr(strRealCol, ".", CompareMethod.Binary)).Replace(".", "")

                    ' When REF_TYPEID is set, rows of the real table are also filtered by
                    ' REF_TYPECOLUMN equal to that ID. The "dbo.<real table>." prefix is stripped
                    ' to leave the bare column name.
                    strRealTypeID = General.GStr(New SqlCommand("SELECT REF_TYPEID FROM TBL_SYSCOLUMN WHERE TABLEID = '" & strRealTbl.Replace("'", "''") & "' AND COLUMNNAME = '" & strCol.Replace("'", "''") & "'", sqlCon).ExecuteScalar)
                    strRealTypeCol = General.GStr(New SqlCommand("SELECT REF_TYPECOLUMN FROM TBL_SYSCOLUMN WHERE TABLEID = '" & strRealTbl.Replace("'", "''") & "' AND COLUMNNAME = '" & strCol.Replace("'", "''") & "'", sqlCon).ExecuteScalar)

                    strRealTypeCol = strRealTypeCol.Replace("dbo." & strRealCol & ".", "")

                    ' REF_JOINCOLUMN names the real table's column holding the record ID; when it
                    ' is empty, the entity's own key column, such as CONTACTID, is assumed.
                    strLinkField = General.GStr(New SqlCommand("SELECT REF_JOINCOLUMN FROM TBL_SYSCOLUMN WHERE TABLEID = '" & strRealTbl.Replace("'", "''") & "' AND COLUMNNAME = '" & strCol.Replace("'", "''") & "'", sqlCon).ExecuteScalar)
                    strLinkField = strLinkField.Replace("dbo." & strRealCol & ".", "")

                    If strLinkField.Trim.Length = 0 Then strLinkField = strLinkMstrTbl

                    ' Identifiers are bracketed with ] doubled and values quoted with ' doubled.
                    ' The typed read matches the entity key column and the type ID together.
                    If strRealTypeID.Length > 0 Then
                        oReturn = New SqlCommand("SELECT [" & strRealLnkCol.Replace("]", "]]") & "] FROM [" & strRealCol.Replace("]", "]]") & "] WHERE [" & strLinkMstrTbl.Replace("]", "]]") & "] = '" & strLinkMstrCol.Replace("'", "''") & "' AND [" & strRealTypeCol.Replace("]", "]]") & "] = '" & strRealTypeID.Replace("'", "''") & "'", sqlCon).ExecuteScalar
                    Else
                        ' A redirect to a different, non-empty table is read through the join
                        ' column. When the real table is the catalogue table itself or empty, the
                        ' column is read straight from strTbl.
                        If strRealCol <> strTbl And strRealCol.Length > 0 Then
                            oReturn = New SqlCommand("SELECT [" & strRealLnkCol.Replace("]", "]]") & "] FROM [" & strRealCol.Replace("]", "]]") & "] WHERE [" & strLinkField.Replace("]", "]]") & "] = '" & strLinkMstrCol.Replace("'", "''") & "'", sqlCon).ExecuteScalar
                        Else
                            oReturn = New SqlCommand("SELECT [" & strCol.Replace("]", "]]") & "] FROM [" & strTbl.Replace("]", "]]") & "] WHERE [" & strLinkMstrTbl.Replace("]", "]]") & "] = '" & strLinkMstrCol.Replace("'", "''") & "'", sqlCon).ExecuteScalar
                        End If
                    End If

                    ' ExecuteScalar gives Nothing when no row matches and DBNull for a NULL cell;
                    ' both leave this block as Nothing.
                    sqlCon.Close()
                    sqlCon.Dispose()

                    If oReturn Is DBNull.Value Then
                        oReturn = Nothing
                    End If

                Catch ex As Exception
                    ' On any database error the connection is released and the value is read
                    ' through the API instead.
                    sqlCon.Dispose()
                    oReturn = Nothing
                    Try
                        oReturn = val.GetValue(ACTObject)
                    Catch ex2 As Exception
                    End Try
                End Try

                ' Whichever path ran, a still-empty result gets one more API attempt; any failure
                ' there is ignored and leaves Nothing.
                If oReturn Is Nothing And Not val Is Nothing Then
                    Try
                        oReturn = val.GetValue(ACTObject)
                    Catch ex3 As Exception
                    End Try
                End If

                Dim retVal = oReturn

                thisStep = "Checking if it's a date and we need to do special stuff"
                ' A non-null value of a field whose name contains DATE, such as "Birth Date", that
                ' converts to empty text is replaced by 1/1/1900 at midnight.
                If Not retVal Is Nothing AndAlso (InStr(UCase(FieldName), "DATE") > 0 And General.GStr(retVal) = "") Then
                    retVal = CDate("1/1/1900 12:00:00 AM")
                End If

                thisStep = "returning our value"
                ' With ReturnString, Nothing becomes "", and date, time and year fields whose text
                ' is exactly "12:00:00 AM" also become "". Without it, the raw object or Nothing
                ' is returned unchanged.
                If ReturnString Then 'if ReturnString we return them as strings
                    If Not retVal Is Nothing Then
                        Select Case CByte(MyField.Field.ACTFieldType)
                            Case ACTTYPE.Date, ACTTYPE.DateTime, ACTTYPE.Time, ACTTYPE.DateYear
                                If retVal.ToString = "12:00:00 AM" Then Return ""
                                Return retVal.ToString
                            Case Else
                                Return retVal.ToString
                        End Select
                    End If

                    Return ""
                Else
                    Return retVal
                End If

            End If

            ' Reached only when CheckField rejects the field.
            Return Nothing

        Catch ex As Exception
            ' Failures outside the inner database Try land here, and Err.Description carries the
            ' caught exception's message. Silent only suppresses the message box; Nothing is
            ' returned either way.
            If Not Silent Then
                MsgBox("GetData:  " & Err.Description & vbNewLine &
                       "FieldName:  " & FieldName & vbNewLine &
                       "Object Type:  " & ACTObject.GetType.ToString & vbNewLine &
                       "Error occurred while " & thisStep)
                Return Nothing

            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns a field's maximum length in characters, or 0 when no length can be found. The API
    ''' field list is searched by name first and then the catalogue is queried; when no field list
    ''' can be obtained, only contacts are searched through their contact descriptors.
    ''' </summary>
    Public Function ACTGetFieldLength(ByVal FieldName As String, ByVal TheEntityType As EntityType) As Integer
        Dim TheRecType As RecordType = CType(GetACTEntityType(TheEntityType), ActFramework.RecordType)
        Dim TheField As FieldDescriptor = Nothing

        Dim FieldDescriptors As FieldDescriptorCollection
        Dim TheACTType As ActFramework.RecordType

        ' Types other than these five map to record type 0.
        Select Case TheEntityType
            Case EntityType.Contact : TheACTType = ActFramework.RecordType.Contact
            Case EntityType.Company : TheACTType = ActFramework.RecordType.Company
            Case EntityType.Group : TheACTType = ActFramework.RecordType.ContactGroup
            Case EntityType.Opportunity : TheACTType = ActFramework.RecordType.Opportunity
            Case EntityType.Product : TheACTType = ActFramework.RecordType.OpportunityProduct
            Case Else : TheACTType = 0
        End Select

        FieldDescriptors = Nothing

        Try
            ' A failure here leaves FieldDescriptors as Nothing, which sends the call to the
            ' contact-only path below.
            FieldDescriptors = ACTFM.Fields.GetFields(TheACTType, ActFramework.Database.FieldDescriptorAccess.ReadAccess)
        Catch ex As Exception

        End Try

        If Not FieldDescriptors Is Nothing Then
            Dim strName As String = ""
            Dim intField As Integer = 0
            ' The first descriptor whose Name matches case-insensitively is taken. A name with no
            ' match reaches the final Return 0 without the catalogue query.
            For intField = 0 To FieldDescriptors.Count - 1
                strName = FieldDescriptors(intField).Name.ToUpper
                If strName = FieldName.ToUpper Then
                    TheField = FieldDescriptors(intField)
                    Exit For
                End If
            Next
            If Not TheField Is Nothing Then
                Dim intLength As Integer = 0
                Try
                    ' GetSize is halved, and CInt rounds halves to even: 100 gives 50, 101 gives
                    ' 50 and 103 gives 52. An exception leaves 0.
                    intLength = CInt(TheField.GetSize / 2)
                Catch ex As Exception

                End Try

                ' A zero length is looked up in the catalogue, matching the entity by the
                ' EntityType member's name (for example Contact) as its DISPLAYNAME and the field
                ' by its display name. No row gives Nothing, which CInt turns into 0; errors also
                ' leave 0.
                If intLength = 0 Then
                    Try
                        Using sqlCon As New SqlConnection(GetConnectionString)
                            sqlCon.Open()

                            Dim strEntityName As String = [Enum].GetName(GetType(EntityType), TheEntityType)

                            intLength = CInt(New SqlCommand("SELECT LENGTH" &
                            " FROM TBL_SYSCOLUMN AS SC" &
                            " LEFT JOIN" &
                            " TBL_SYSTABLE AS ST ON SC.TABLEID = ST.TABLEID" &
                            " LEFT JOIN" &
                            " TBL_SYSENTITY_SYSTABLE AS SEST ON ST.TABLEID = SEST.TABLEID" &
                            " LEFT JOIN" &
                            " TBL_SYSENTITY AS SE ON SEST.ENTITYID = SE.ENTITYID" &
                            " WHERE SE.DISPLAYNAME = '" & strEntityName.Replace("'", "''") & "'" &
                            " AND SC.DISPLAYNAME = '" & FieldName.Replace("'", "''") & "'", sqlCon).ExecuteScalar)

                            ' The Using block releases the connection on success and on an exception.
                            sqlCon.Close()
                        End Using

                    Catch ex As Exception

                    End Try
                End If
                Return intLength
            End If
        Else
            ' Only contacts have this fallback; every other type ends at Return 0.
            Select Case TheEntityType
                Case EntityType.Contact
                    Dim TheContactField As Act.Framework.Contacts.ContactFieldDescriptor = Nothing
                    Dim ContactFieldDescs() As Act.Framework.Contacts.ContactFieldDescriptor = ACTFM.Contacts.GetContactFieldDescriptors
                    Dim intStat As Integer = 0

                    ' Display names are searched first and column names only if none matched. With
                    ' no Exit For, the last matching entry in the array wins.
                    For intStat = 0 To ContactFieldDescs.Length - 1
                        If ContactFieldDescs(intStat).DisplayName.ToUpper = FieldName.ToUpper Then
                            TheContactField = ContactFieldDescs(intStat)
                        End If
                    Next
                    If TheContactField Is Nothing Then
                        For intStat = 0 To ContactFieldDescs.Length - 1
                            If ContactFieldDescs(intStat).ColumnName.ToUpper = FieldName.ToUpper Then
                                TheContactField = ContactFieldDescs(intStat)
                            End If
                        Next
                    End If


                    If Not TheContactField Is Nothing Then
                        Dim intLength As Integer = 0
                        Dim LenAttrib As Act.Framework.Database.LengthAttribute

                        Try
                            ' LengthAttribute is tried first, and StringSizeAttribute only when
                            ' that gives 0. A missing attribute ends in a caught exception and
                            ' leaves the length at 0.
                            LenAttrib = DirectCast(TheContactField.Attributes.Item(GetType(Act.Framework.Database.LengthAttribute)), Act.Framework.Database.LengthAttribute)
                            If LenAttrib.Length > 0 Then intLength = LenAttrib.Length
                        Catch ex As Exception

                        End Try
                        If intLength = 0 Then
                            Dim SSAttrib As Act.Framework.MutableEntities.StringSizeAttribute

                            Try
                                SSAttrib = DirectCast(TheContactField.Attributes.Item(GetType(Act.Framework.MutableEntities.StringSizeAttribute)), Act.Framework.MutableEntities.StringSizeAttribute)
                                If SSAttrib.Size > 0 Then intLength = SSAttrib.Size
                            Catch ex As Exception
                            End Try
                        End If

                        Return intLength

                    End If
            End Select
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Maps a field's ACTFieldType to the .NET type its values are handled as. Date, DateTime, Time
    ''' and DateYear give DateTime; Money and Decimal give Decimal; Numeric gives Integer and
    ''' CheckBox gives Boolean. All other codes, including MoneyNative and any unlisted code, give
    ''' String, and Field is late-bound, so any object exposing ACTFieldType is accepted.
    ''' </summary>
    Function GetTypeForField(ByVal Field As Object) As System.Type
        Select Case Field.ACTFieldType
            Case ACTTYPE.Date
                Return GetType(DateTime)
            Case ACTTYPE.Memo
                Return GetType(String)
            Case ACTTYPE.Money
                Return GetType(Decimal)
            Case ACTTYPE.DateTime
                Return GetType(DateTime)
            Case ACTTYPE.Time
                Return GetType(DateTime)
            Case ACTTYPE.Decimal
                Return GetType(Decimal)
            Case ACTTYPE.MoneyNative
                Return GetType(String)
            Case ACTTYPE.AlphaNumeric
                Return GetType(String)
            Case ACTTYPE.Lookup
                Return GetType(String)
            Case ACTTYPE.Popup
                Return GetType(String)
            Case ACTTYPE.Numeric
                Return GetType(Integer)
            Case ACTTYPE.DURATION
                Return GetType(String)
            Case ACTTYPE.DateYear
                Return GetType(DateTime)
            Case ACTTYPE.LINKANDRETURNONLY
                Return GetType(String)
            Case ACTTYPE.Category
                Return GetType(String)
            Case ACTTYPE.CheckBox
                Return GetType(Boolean)
            Case Else
                Return GetType(String)
        End Select
    End Function

#End Region

End Module
