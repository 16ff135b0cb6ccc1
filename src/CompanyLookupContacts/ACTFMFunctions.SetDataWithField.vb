' Writes a value into an ACT field on a record object, blanking the field when the value is empty
' and otherwise converting it to the field's type first. Empty or single-space strings get a blank
' value chosen by field type, and the sub returns early. Other values pass through
' GetDataAsTypeForField and are written with Field.SetValue, or through the record's
' OpportunityFields list for opportunity user columns, depending on the module-level flag
' boolSkipOpportunityFieldsCollection. A failed write is retried by trimming to the field length,
' by coercing to a type named in the error message, or by calling SetIsReadOnly. ThrowException
' decides throughout whether errors reach the caller or become message boxes.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Partial Module ACTFMFunctions

    ''' <summary>
    ''' A Nothing Field makes the sub return without doing anything. NewData is ByRef but never
    ''' assigned here, so the caller's variable is left as it was; all work is done on the local
    ''' Data.
    ''' </summary>
    Public Sub SetDataWithField(ByVal ACTObject As Object, ByVal Field As Object, ByRef NewData As Object, Optional ByVal ThrowException As Boolean = False)
        If Field IsNot Nothing Then
            ' It's a valid field, so try to get the ACTFM data from it
            Dim strWhereAt As String = ""
            Dim Data = NewData
            Try
                ' If the field data being returned is empty, set it to " " so it erases the old data in the field. Otherwise, ACT leaves the old field contents.
                strWhereAt = "Checking if Data is nothing"
                ' Turning Nothing into "" sends a missing value into the blanking branch below,
                ' the same as an empty string.
                If Data Is Nothing Then Data = ""

                strWhereAt = "Checking if Data is a string"
                If TypeOf (Data) Is String Then
                    strWhereAt = "Checking if Data is basically nothing"
                    ' Non-string values such as numbers, dates or booleans skip this branch even
                    ' when they are zero or False.
                    If Data = " " Or Data = "" Then

                        strWhereAt = "Select Case Field.ACTFieldType"
                        ' The blank value depends on the numeric type. Types 10 to 13 get three
                        ' writes: " ", then "", then Nothing. Types 7, 8, 9, 14 and 15 get
                        ' Nothing. Types 1 to 6, 16 and 17 get "". Type 0 gets False, and any
                        ' other type gets no write at all.
                        Select Case Field.ACTFieldType
                            Case CType(13, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                ' If one of these writes throws, the later ones are skipped, and
                                ' the outermost catch reports the error with strWhereAt set to
                                ' "Setting field value".
                                Field.SetValue(ACTObject, " ")
                                Field.SetValue(ACTObject, "")
                                Field.SetValue(ACTObject, Nothing)
                            Case CType(15, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, Nothing)
                            Case CType(1, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, "")
                            Case CType(8, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, Nothing)
                            Case CType(10, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, " ")
                                Field.SetValue(ACTObject, "")
                                Field.SetValue(ACTObject, Nothing)
                            Case CType(12, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, " ")
                                Field.SetValue(ACTObject, "")
                                Field.SetValue(ACTObject, Nothing)
                            Case CType(9, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, Nothing)
                            Case CType(16, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, "")
                            Case CType(2, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, "")
                            Case CType(3, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, "")
                            Case CType(5, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, "")
                            Case CType(7, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, Nothing)
                            Case CType(17, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, "")
                            Case CType(14, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, Nothing)
                            Case CType(11, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, " ")
                                Field.SetValue(ACTObject, "")
                                Field.SetValue(ACTObject, Nothing)
                            Case CType(4, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, "")
                            Case CType(6, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                Field.SetValue(ACTObject, "")
                            Case CType(0, Act.Framework.Database.FieldDataType)
                                strWhereAt = "Setting field value"
                                ' Type 0 is cleared with the boolean False rather than an empty or
                                ' Nothing value.
                                Field.SetValue(ACTObject, False)
                        End Select
                        strWhereAt = "Calling ACTObject.Update"
                        Try
                        Catch ex As Exception
                        End Try
                        ' Blank strings never reach the conversion and normal write below, even
                        ' for a field type with no matching case.
                        Exit Sub
                    End If
                End If

                Try
                    ' If conversion fails, ThrowException passes the error on; otherwise the
                    ' message is shown when interactive, and Data keeps its unconverted value and
                    ' is still written below.
                    Data = GetDataAsTypeForField(Field, Data)
                Catch ex1 As Exception
                    ' Throw with no operand rethrows the conversion error. It is still inside the
                    ' outer Try, so the final catch receives it and throws it on to the caller.
                    If ThrowException Then Throw
                    Try
                        ' If reading DisplayName fails while this message is being built, the
                        ' inner catch shows a message about the display name instead.
                        If Environment.UserInteractive Then MsgBox("Error getting data as correct type for " & Field.DisplayName.ToString & "." & vbCrLf & ex1.Message)
                    Catch ex2 As Exception
                        MsgBox("Error getting displayname for field." & vbCrLf & ex2.Message)
                    End Try
                End Try

                Try
                    ' Only a column name matching "USER" together with a table name matching "OPP"
                    ' takes the OpportunityFields route; every other field is written with
                    ' Field.SetValue.
                    If Not (IsInStr(Field.ColumnName, "USER") And IsInStr(Field.TableName, "OPP")) Then
                        Field.SetValue(ACTObject, Data)
                    Else
                        Try
                            ' boolSkipOpportunityFieldsCollection is shared across calls. Once the
                            ' catch below sets it, this sub never clears it, so later opportunity
                            ' user columns go straight to Field.SetValue.
                            If Not boolSkipOpportunityFieldsCollection Then
                                ' Each USERn column maps to index n-1; for example, USER3 goes to
                                ' OpportunityFields(2). A matching column outside USER1 to USER8
                                ' is written through Field.SetValue.
                                Select Case Field.ColumnName.ToUpper
                                    Case "USER1"
                                        ACTObject.OpportunityFields(0) = Data
                                    Case "USER2"
                                        ACTObject.OpportunityFields(1) = Data
                                    Case "USER3"
                                        ACTObject.OpportunityFields(2) = Data
                                    Case "USER4"
                                        ACTObject.OpportunityFields(3) = Data
                                    Case "USER5"
                                        ACTObject.OpportunityFields(4) = Data
                                    Case "USER6"
                                        ACTObject.OpportunityFields(5) = Data
                                    Case "USER7"
                                        ACTObject.OpportunityFields(6) = Data
                                    Case "USER8"
                                        ACTObject.OpportunityFields(7) = Data
                                    Case Else
                                        Field.SetValue(ACTObject, Data)
                                End Select
                            Else
                                Field.SetValue(ACTObject, Data)
                            End If
                        Catch ex As Exception
                            ' Any failure in the OpportunityFields write sets the flag and retries
                            ' once with Field.SetValue. If that retry throws too, the error
                            ' reaches the catch below like any other failed write.
                            boolSkipOpportunityFieldsCollection = True
                            Field.SetValue(ACTObject, Data)
                        End Try
                        Try
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                    Try
                        ' Read-only failures are recognised only by their message text. Every
                        ' other write failure goes to the trim-and-coerce path.
                        If Not IsInStr(ex.Message, "read-only field") Then
                            Dim intSubEntity As EntityType
                            Try
                                If IsInStr(ACTObject.GetType.ToString, "Company") Then
                                    intSubEntity = EntityType.Company
                                ElseIf IsInStr(ACTObject.GetType.ToString, "Contact") Then
                                    intSubEntity = EntityType.Contact
                                ElseIf IsInStr(ACTObject.GetType.ToString, "Group") Then
                                    intSubEntity = EntityType.Group
                                ElseIf IsInStr(ACTObject.GetType.ToString, "Opportunity") Then
                                    intSubEntity = EntityType.Opportunity
                                End If
                                ' The temporary ACTField is built from the display name and the
                                ' record's short runtime type name. When CheckField accepts it,
                                ' the result of GetField replaces it and supplies the Length used
                                ' below.
                                Dim objTempFld As New ACTField(Field.DisplayName.ToString, ACTObject.GetType.Name.ToString)

                                If CheckField(objTempFld) Then
                                    objTempFld = GetField(objTempFld)
                                End If

                                ' Mid keeps the first Length characters. For example, a Length of
                                ' 5 and a Data of "Springfield" writes "Sprin". A failure in this
                                ' write or in the lookup above moves to the type-based retry.
                                Field.SetValue(ACTObject, Mid(Data, 1, objTempFld.Length))
                            Catch exLength As Exception

                                Dim success As Boolean = False
                                ' The retry type is read from the first write's message (ex), not
                                ' from the trimming failure. The value is converted through GVal.
                                ' When no retry succeeds, ThrowException passes the first error on;
                                ' otherwise a message appears when the session is interactive.
                                If IsInStr(ex.Message, "System.Int32") Then
                                    Try
                                        Field.SetValue(ACTObject, CInt(GVal(Data)))
                                        success = True
                                    Catch exInner As Exception
                                    End Try
                                ElseIf IsInStr(ex.Message, "System.Decimal") Then
                                    Try
                                        Field.SetValue(ACTObject, CDec(GVal(Data)))
                                        success = True
                                    Catch exInner As Exception
                                    End Try
                                ElseIf IsInStr(ex.Message, "System.Boolean") Then
                                    Try
                                        Field.SetValue(ACTObject, GBool(GVal(Data)))
                                        success = True
                                    Catch exInner As Exception
                                    End Try
                                End If
                                ' Throw ex rethrows the first write failure. The ex2 handler
                                ' catches it and passes it on, because ThrowException is set.
                                If Not success And ThrowException Then Throw ex
                                Try
                                    ' The message quotes both the field's display name and the
                                    ' value that could not be written.
                                    If Not success And Environment.UserInteractive Then MsgBox("Error setting value of field """ & Field.DisplayName.ToString & """ to """ & Data & """." & vbCrLf & ex.Message)
                                Catch exMsgBox As Exception
                                End Try
                            End Try
                        Else
                            Dim intSubEntity As EntityType
                            Try
                                ' This matches the upper-cased short type name exactly, unlike the
                                ' substring tests above. A name matching none of the cases leaves
                                ' intSubEntity at the enum's default value.
                                Select Case UCase(ACTObject.GetType.Name.ToString)
                                    Case "CONTACT"
                                        intSubEntity = EntityType.Contact
                                    Case "COMPANY"
                                        intSubEntity = EntityType.Company
                                    Case "GROUP"
                                        intSubEntity = EntityType.Group
                                    Case "OPPORTUNITY"
                                        intSubEntity = EntityType.Opportunity
                                End Select
                                ' SetIsReadOnly is called with False for this display name and
                                ' entity before the value is written again. A failure in either
                                ' call is rethrown to the ex2 handler.
                                SetIsReadOnly(Field.DisplayName.ToString, intSubEntity, False)
                                Field.SetValue(ACTObject, Data)
                            Catch exSetIsReadOnly As Exception
                                Throw exSetIsReadOnly
                            End Try
                        End If

                    Catch ex2 As Exception
                        ' With ThrowException set, every level here rethrows, so the error passes
                        ' through ex3, ex4 and the outermost catch to the caller. Without it, each
                        ' message relies on less than the one before: first the field's display
                        ' name, then only Data, then neither. A message that fails to build
                        ' therefore falls through to the next level.
                        Try
                            If Not ThrowException Then
                                If Environment.UserInteractive Then MsgBox("Error getting data and fieldname for " & Field.DisplayName.ToString & "." & vbCrLf & ex2.Message)
                            Else
                                Throw ex2
                            End If
                        Catch ex3 As Exception
                            Try
                                If Not ThrowException Then
                                    If Environment.UserInteractive Then MsgBox("Error getting fieldname with data = " & Data & "." & vbCrLf & ex3.Message)
                                Else
                                    Throw ex3
                                End If
                            Catch ex4 As Exception
                                If Not ThrowException Then
                                    If Environment.UserInteractive Then MsgBox("Error reading either the field or the data." & vbCrLf & ex4.Message)
                                Else
                                    Throw ex4
                                End If
                            End Try
                        End Try
                    End Try
                End Try
            Catch ex As Exception
                ' This outermost handler catches anything escaping above, such as a failed blank
                ' write or a rethrown error. When ThrowException is off, messages containing "does
                ' not allow" are dropped silently, and all others name the step recorded in
                ' strWhereAt.
                If Not ThrowException Then
                    If Not IsInStr(ex.Message, "does not allow") Then
                        If Environment.UserInteractive Then MsgBox("Error setting field value while " & strWhereAt & "." & vbCrLf & ex.Message)
                    End If
                Else
                    Throw ex
                End If
            End Try
        End If

    End Sub

End Module
