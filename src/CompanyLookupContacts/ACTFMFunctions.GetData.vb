' Reads one named field from an object of the host contact-management model and returns it either
' as display text or as the raw value. GetData answers ID requests straight from the object.
' Otherwise it checks the field with CheckField and resolves it with GetField. It then reads the
' value through the field's GetValue, retries by display name through ACTGetDBFieldObject, and as
' a last resort queries SQL Server using the table and column found by GetReflectedProperty. The
' result is then formatted by field type, and the ThisStep text set before each stage names the
' failing stage in the error message.
Imports System.Data.SqlClient
Imports System.Reflection

Partial Module ACTFMFunctions

    Public Function GetData(ByVal ACTObject As Object, ByVal FieldName As String, Optional ByVal Silent As Boolean = False, Optional ByVal SkipID As Boolean = False, Optional ByVal ReturnString As Boolean = True) As Object
        'Process:  Get values from ACT! for the passed object/field
        Dim ThisStep As String = ""
        Dim MyField As ACTField
        Dim ObjectType As String
        Dim StartDate As Date
        Dim foundField As Boolean
        Dim val As Object
        Try

            'Setup locals
            ThisStep = "Getting the Start DateTime"
            StartDate = Now()
            ObjectType = ""

            ThisStep = "Getting the ObjectType"
            ' The runtime type name decides the object type, so a Contact object gives "CONTACT";
            ' custom sub-entities use their EntityName instead, which is not upper-cased here.
            ObjectType = UCase(ACTObject.GetType.Name.ToString())

            If ObjectType = "CUSTOMSUBENTITY" Then
                ObjectType = ACTObject.EntityName
            End If

            ThisStep = "Creating the ACTField"
            MyField = New ACTField(FieldName, ACTObject)

            If SkipID = False Then
                'If we are looking for the ID, return it straight from the object
                ThisStep = "Checking if we want the ID"
                ' Both the bare "ID" and the type-prefixed form match, e.g. "ContactID" on a
                ' Contact object compares "CONTACTID" to "CONTACT" + "ID"; the check is skipped
                ' entirely when SkipID is True.
                If UCase(FieldName) = "ID" Or UCase(FieldName) = ObjectType.ToUpper + "ID" Then
                    Select Case ObjectType
                        Case "CONTACT"
                            GetData = ACTObject.ID.ToString
                        Case "COMPANY"
                            GetData = ACTObject.ID.ToString
                        Case "GROUP"
                            GetData = ACTObject.ID.ToString
                        ' Activities are the only branch that reads ActivityID; every other type,
                        ' including unknown ones, reads ID.
                        Case "ACTIVITY"
                            GetData = ACTObject.ActivityID.ToString
                        Case "NOTE"
                            GetData = ACTObject.ID.ToString
                        Case "HISTORY"
                            GetData = ACTObject.ID.ToString
                        Case "OPPORTUNITY"
                            GetData = ACTObject.ID.ToString
                        Case "PRODUCT", "OPPORTUNITYPRODUCT"
                            GetData = ACTObject.ID.ToString
                        Case "CUSTOMENTITY"
                            GetData = ACTObject.ID.ToString
                        Case Else
                            GetData = ACTObject.ID.ToString
                    End Select
                    Exit Function
                End If
            End If

            'check to see if the field exists
            ThisStep = "Running CheckField"
            ' When CheckField rejects the field, this whole block is skipped and the function
            ' returns Nothing.
            If CheckField(MyField) Then
                val = Nothing
                'just in case we're passed a field in a child (eg Title from the contact in activity)
                ThisStep = "Trying to get the field"
                ' GetField may swap in a field that belongs to a child object, which is why
                ' RequestedObjectType and DisplayName are used from here on.
                MyField = GetField(MyField)


                ThisStep = "Setting val to MyField.Field.GetValue(ACTObject)"
                ' Despite its name, foundField ends up True only when the display-name lookup
                ' threw, and that is what triggers the direct database query below.
                foundField = False
                Try
                    'use the standard method first
                    val = MyField.Field.GetValue(ACTObject)
                Catch ex As Exception
                    Try
                        'if that fails, try a case-sensitive try at the called name
                        val = ACTGetDBFieldObject(MyField.DisplayName, MyField.RequestedObjectType, False, False).GetValue(ACTObject)
                    Catch exCS As Exception
                        foundField = True
                    End Try
                End Try

                ' A Nothing value is retried by display name even if the first read succeeded, and
                ' foundField is reset so that only this attempt's outcome counts.
                If val Is Nothing Then
                    Try
                        foundField = False
                        val = ACTGetDBFieldObject(MyField.DisplayName, MyField.RequestedObjectType, False, False).GetValue(ACTObject)
                    Catch exCSFail As Exception
                        foundField = True
                    End Try
                End If

                If foundField = True Then
                    'essentially we were unable to find the field in the object, no avenue available
                    'so, now that we have our object, get just that one field
                    Try
                        Dim dbColumn As Object
                        Dim rDBField As Object
                        rDBField = ACTGetDBFieldObject(FieldName, MyField.RequestedObjectType, False, False)
                        Dim retDBColumn As Boolean = False
                        dbColumn = Nothing
                        Try
                            ' The column descriptor may be a non-public member, so reflection is
                            ' used; if it is absent, the table and column names come from MyField.
                            dbColumn = GetReflectedProperty(rDBField, "column")
                        Catch ex As Exception
                        End Try
                        Dim dbColumnName As String = MyField.ColumnName
                        Dim dbTableName As String = MyField.TableName
                        Dim dbTypeColumn As String = ""
                        Dim dbTypeValue As String = ""
                        ' When the column defines a type discriminator column, its value is read
                        ' too so the query can filter rows that share one table.
                        If dbColumn IsNot Nothing Then
                            dbColumnName = dbColumn.ColumnName
                            dbTableName = dbColumn.TableName
                            Try
                                dbTypeColumn = dbColumn.TypeColumnName
                            Catch ex As Exception
                            End Try
                            Try
                                dbTypeValue = dbColumn.TypeColumnValue
                            Catch ex As Exception
                            End Try
                        End If
                        ' The key column is derived from the object type, e.g. RequestedObjectType
                        ' "Contact" gives "CONTACTID".
                        Dim rIDField As String = MyField.RequestedObjectType.ToUpper + "ID"
                        ' Identifiers are bracketed and concatenated, while the ID and type values
                        ' are passed as parameters; any failure in this block is swallowed and val
                        ' keeps whatever the earlier attempts left.
                        Using dbConn As New SqlClient.SqlConnection(GetConnectionString())
                            dbConn.Open()

                            If dbTypeColumn.Trim.Length = 0 Then
                                Dim SQLCmd As New SqlClient.SqlCommand("SELECT [" & dbColumnName & "] FROM [" & dbTableName & "] WHERE [" & rIDField & "] = @ID", dbConn)
                                SQLCmd.Parameters.AddWithValue("@ID", ACTObject.ID.ToString)
                                val = SQLCmd.ExecuteScalar
                                SQLCmd.Dispose()
                            Else
                                Dim SQLCmd As New SqlClient.SqlCommand("SELECT [" & dbColumnName & "] FROM [" & dbTableName & "] WHERE [" & rIDField & "] = @ID AND [" & dbTypeColumn & "] = @TypeValue", dbConn)
                                SQLCmd.Parameters.AddWithValue("@ID", ACTObject.ID.ToString)
                                SQLCmd.Parameters.AddWithValue("@TypeValue", dbTypeValue)
                                val = SQLCmd.ExecuteScalar
                                SQLCmd.Dispose()
                            End If
                            dbConn.Close()
                        End Using
                    Catch exDB As Exception
                    End Try
                End If

                ThisStep = "Checking if it's a date and we need to do special stuff"
                If Not val Is Nothing Then
                    ' Any field whose name contains "DATE" with an empty value becomes midnight on
                    ' 1/1/1900, which the formatting below then reduces to a bare date for
                    ' date-only types.
                    If InStr(UCase(FieldName), "DATE") > 0 And val.ToString = "" Then
                        val = CDate("1/1/1900 12:00:00 AM")
                    End If
                End If
                ThisStep = "returning our value"
                If ReturnString Then
                    If Not val Is Nothing Then
                        ' The numeric field-type codes select the formatting; for all other codes
                        ' the value is returned through ToString.
                        Select Case CByte(MyField.Field.ACTFieldType)
                            Case 10, 11, 12, 13 'datetime
                                'see if this is a '12:00 AM' version of time ONLY and if so, return a blank
                                If val.ToString = "12:00:00 AM" Then
                                    GetData = ""
                                    Exit Function
                                End If
                                Select Case CByte(MyField.Field.ActfieldType)
                                    Case 10, 13 'date
                                        ' For example, "3/4/2020 12:00:00 AM" becomes "3/4/2020",
                                        ' while a non-midnight time is kept.
                                        GetData = val.ToString.Replace(" 12:00:00 AM", "")
                                    Case Else
                                        GetData = val.ToString
                                End Select
                                Exit Function
                            Case Else
                                GetData = val.ToString
                                Exit Function
                        End Select
                    Else
                        GetData = ""
                        Exit Function
                    End If
                Else
                    ' With ReturnString False, the raw value is returned unformatted and may be
                    ' Nothing.
                    GetData = val
                    Exit Function
                End If
            End If

            GetData = Nothing
            Exit Function
        Catch exAll As Exception
            ' In both branches the function returns Nothing, because the return value is never
            ' assigned after the failure; Silent only suppresses the message box.
            If Silent = False Then
                MsgBox("GetData:  " & Err.Description & vbCrLf & "FieldName:  " & FieldName & vbCrLf & "Object Type:  " & ACTObject.GetType.ToString & vbCrLf & "Error occurred while " & ThisStep)
            Else
                GetData = Nothing
            End If
        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Looks up an instance member by name, public or not, trying properties first and then fields,
    ''' and returns Nothing when neither exists; a Nothing Item throws, which the caller above
    ''' catches.
    ''' </summary>
    Private Function GetReflectedProperty(ByVal Item As Object, ByVal PropertyName As String) As Object
        Dim piInfo As PropertyInfo
        piInfo = Item.GetType.GetProperty(PropertyName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.GetProperty)
        Dim propValue As Object = Nothing
        If Not piInfo Is Nothing Then
            propValue = piInfo.GetValue(Item, Nothing)
        Else
            'if we didn't find a matching property, check fields
            Dim fiInfo As FieldInfo = Item.GetType.GetField(PropertyName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.GetField)
            If Not fiInfo Is Nothing Then
                propValue = fiInfo.GetValue(Item)
            End If
        End If
        GetReflectedProperty = propValue
        Exit Function

    End Function

End Module
