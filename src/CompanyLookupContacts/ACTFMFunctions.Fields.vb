Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Users
Imports ActDatabase = Act.Framework.Database

Partial Module ACTFMFunctions

    ''' <summary>
    ''' The kinds of record whose fields the functions here read and write.
    ''' </summary>
    Public Enum EntityType
        Contact
        Company
        Group
        Opportunity
        Product
    End Enum

    ''' <summary>
    ''' Field kinds by the host's field-type numbers.
    ''' </summary>
    Public Enum ACTTYPE
        CheckBox = 0
        AlphaNumeric = 1
        Memo = 2
        Lookup = 3
        LINKANDRETURNONLY = 4
        Popup = 6
        Numeric = 7
        [Decimal] = 8
        Money = 9
        [Date] = 10
        Time = 11
        DateTime = 12
        DateYear = 13
        DURATION = 14
        Category = 16
        MoneyNative = 17
    End Enum

    Public Enum ACTDataTypes
        CheckBox = ACTTYPE.CheckBox
    End Enum

    ''' <summary>
    ''' Set once a write through an opportunity's OpportunityFields has failed; SetDataWithField
    ''' then writes those columns through the field itself.
    ''' </summary>
    Private boolSkipOpportunityFieldsCollection As Boolean = False

    ''' <summary>
    ''' A field asked for by name of a kind of record, and the host's field it resolves to.
    ''' </summary>
    Public Class ACTField
        Public Property Field As Object
        Public Property DisplayName As String
        Public Property RequestedObjectType As String
        Public Property ColumnName As String = ""
        Public Property TableName As String = ""
        Public Property Length As Integer
        Friend ReadOnly FieldName As String
        Friend ReadOnly Record As Object

        ''' <summary>
        ''' The field named FieldName (display or column name) of ACTObject's kind of record.
        ''' </summary>
        Public Sub New(ByVal FieldName As String, ByVal ACTObject As Object)
            Me.New(FieldName, ACTObject.GetType.Name)
            Record = ACTObject
        End Sub

        ''' <summary>
        ''' The field named FieldName of the kind of record named ObjectType, as "Contact".
        ''' </summary>
        Public Sub New(ByVal FieldName As String, ByVal ObjectType As String)
            Me.FieldName = FieldName
            RequestedObjectType = If(ObjectType.StartsWith("Activity"), "Activity", ObjectType)
            DisplayName = FieldName
            SetField(ACTGetDBFieldObject(FieldName, RequestedObjectType))
        End Sub

        Friend Sub SetField(ByVal Descriptor As Object)
            Field = Descriptor
            If Descriptor Is Nothing Then Exit Sub
            DisplayName = Descriptor.DisplayName
            ColumnName = Descriptor.ColumnName
            TableName = Descriptor.TableName
            Length = Descriptor.Length
        End Sub
    End Class

    ''' <summary>
    ''' A contact's field read and written through an activity, history or note: the values are
    ''' those of its first contact.
    ''' </summary>
    Private Class ChildField
        Private ReadOnly Descriptor As ActDatabase.FieldDescriptor
        Public Sub New(ByVal Descriptor As ActDatabase.FieldDescriptor)
            Me.Descriptor = Descriptor
        End Sub
        Public ReadOnly Property ACTFieldType As ActDatabase.FieldDataType
            Get
                Return Descriptor.ACTFieldType
            End Get
        End Property
        Public ReadOnly Property DisplayName As String
            Get
                Return Descriptor.DisplayName
            End Get
        End Property
        Public ReadOnly Property ColumnName As String
            Get
                Return Descriptor.ColumnName
            End Get
        End Property
        Public ReadOnly Property TableName As String
            Get
                Return Descriptor.TableName
            End Get
        End Property
        Public ReadOnly Property Length As Integer
            Get
                Return Descriptor.Length
            End Get
        End Property
        Public Function GetValue(ByVal Parent As Object) As Object
            Return Descriptor.GetValue(Parent.ContactList(0))
        End Function
        Public Sub SetValue(ByVal Parent As Object, ByVal Value As Object)
            Dim objContact As Contact = Parent.ContactList(0)
            Descriptor.SetValue(objContact, Value)
            objContact.Update()
        End Sub
    End Class

    ''' <summary>
    ''' True when the field is one of the record's own, or a contact's field of a record that has
    ''' contacts.
    ''' </summary>
    Public Function CheckField(ByVal Field As ACTField) As Boolean
        Return Field.Field IsNot Nothing OrElse GetField(Field).Field IsNot Nothing
    End Function

    ''' <summary>
    ''' The field itself, or for a record with contacts (such as an activity) the field of its
    ''' first contact.
    ''' </summary>
    Public Function GetField(ByVal Field As ACTField) As ACTField
        If Field.Field IsNot Nothing Then Return Field
        Dim objChild As New ACTField(Field.FieldName, "Contact")
        Dim boolHasContacts As Boolean = Field.Record IsNot Nothing AndAlso TypeOf Field.Record Is LinkedRecord
        If objChild.Field Is Nothing OrElse Not boolHasContacts Then Return Field
        objChild.SetField(New ChildField(objChild.Field))
        Return objChild
    End Function

    Private Function EntityTypeNamed(ByVal EntityName As String) As EntityType
        Dim intType As EntityType
        If Not [Enum].TryParse(GStr(EntityName).Trim, True, intType) Then Return CType(-1, EntityType)
        Return intType
    End Function

    ''' <summary>
    ''' The host's field of that entity ("Contact", "Company", "Group", "Opportunity") named
    ''' FieldName: by display name first when ByDisplayName, else by column name first, then by
    ''' the other. Nothing when there is none.
    ''' </summary>
    Public Function ACTGetDBFieldObject(ByVal FieldName As String, ByVal EntityName As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal ByDisplayName As Boolean = False) As Object
        Dim colFields As ActDatabase.FieldDescriptorCollection = ACTFM.Fields.GetFields(GetACTEntityType(EntityTypeNamed(EntityName)), ActDatabase.FieldDescriptorAccess.ReadAccess)
        Dim intCompare As StringComparison = If(CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        For Each boolDisplay As Boolean In {ByDisplayName, Not ByDisplayName}
            For Each objField As ActDatabase.FieldDescriptor In colFields
                If String.Equals(If(boolDisplay, objField.DisplayName, objField.ColumnName), GStr(FieldName).Trim, intCompare) Then Return objField
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The column name of the field, or "" when there is no such field.
    ''' </summary>
    Public Function ACTGetDBFieldName(ByVal FieldName As String, ByVal EntityName As String, Optional ByVal ByDisplayName As Boolean = True, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal Silent As Boolean = True) As String
        Dim objField As Object = ACTGetDBFieldObject(FieldName, EntityName, CaseSensitive, ByDisplayName)
        Return If(objField Is Nothing, "", objField.ColumnName)
    End Function

    ''' <summary>
    ''' The table name of the field, or "" when there is no such field.
    ''' </summary>
    Public Function ACTGetDBTableName(ByVal FieldName As String, ByVal EntityName As String, Optional ByVal ByDisplayName As Boolean = True, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal Silent As Boolean = True) As String
        Dim objField As Object = ACTGetDBFieldObject(FieldName, EntityName, CaseSensitive, ByDisplayName)
        Return If(objField Is Nothing, "", objField.TableName)
    End Function

    ''' <summary>
    ''' The write twin of GetData: puts NewData in the record's field through SetDataWithField, and
    ''' saves the record when UpdateRecord is set. False when the record has no such field.
    ''' </summary>
    Public Function SetData(ByVal ACTObject As Object, ByVal FieldName As String, ByVal NewData As Object, Optional ByVal Silent As Boolean = False, Optional ByVal UpdateRecord As Boolean = False, Optional ByVal ThrowException As Boolean = False) As Boolean
        Dim MyField As New ACTField(FieldName, ACTObject)
        If Not CheckField(MyField) Then
            If ThrowException Then Throw New ArgumentException("There is no field " & FieldName & " on " & MyField.RequestedObjectType & ".")
            Return False
        End If
        SetDataWithField(ACTObject, GetField(MyField).Field, NewData, ThrowException)
        If UpdateRecord Then ACTObject.Update()
        Return True
    End Function

    ''' <summary>
    ''' Makes the field of that entity writable (False) or read-only (True).
    ''' </summary>
    Public Sub SetIsReadOnly(ByVal FieldName As String, ByVal Entity As EntityType, ByVal IsReadOnly As Boolean)
        Dim objField As ActDatabase.FieldDescriptor = ACTGetDBFieldObject(FieldName, Entity.ToString, False, True)
        objField.SetReadOnly(IsReadOnly)
    End Sub

    Public Sub ACTLinkCompany(ByVal Contact As Contact, ByVal Company As Company)
        Company.LinkContact(Contact)
    End Sub

    ''' <summary>
    ''' The user whose display name or logon is Name, ignoring case; Nothing when there is none.
    ''' </summary>
    Public Function ACTGetUser(ByVal Name As String) As User
        For Each objUser As User In ACTFM.Users.Users
            If String.Equals(objUser.DisplayName, Name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(objUser.UserLogOn, Name, StringComparison.OrdinalIgnoreCase) Then Return objUser
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The e-mail fields of the entity.
    ''' </summary>
    Public Function ACTGetEmailFieldsForEntity(ByVal Entity As EntityType) As ArrayList
        Dim colFields As New ArrayList
        For Each objField As ActDatabase.FieldDescriptor In ACTFM.Fields.GetFields(GetACTEntityType(Entity), ActDatabase.FieldDescriptorAccess.ReadAccess)
            If objField.ACTFieldType = ActDatabase.FieldDataType.Email Then colFields.Add(objField)
        Next
        Return colFields
    End Function

    Public Function GetACTEntityType(ByVal Entity As EntityType) As RecordType
        Select Case Entity
            Case EntityType.Contact : Return RecordType.Contact
            Case EntityType.Company : Return RecordType.Company
            Case EntityType.Group : Return RecordType.ContactGroup
            Case EntityType.Opportunity : Return RecordType.Opportunity
            Case EntityType.Product : Return RecordType.OpportunityProduct
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The host database's SQL Server on this machine, signed in as the Windows user.
    ''' </summary>
    Public Function GetConnectionString() As String
        Return "Data Source=localhost;Initial Catalog=ACT;Integrated Security=SSPI;Connect Timeout=5"
    End Function

End Module
