' Stand-in for the CRM host's SDK: field types, field descriptors and the fixed schema of the
' in-memory database that the host keeps.
Imports System.ComponentModel
Imports Act.Framework.MutableEntities

Namespace Act.Framework.Database
    ''' <summary>
    ''' The kinds of field; the numbers are the ones the plug-in compares with.
    ''' </summary>
    Public Enum FieldDataType
        [Boolean] = 0
        Character = 1
        Memo = 2
        Phone = 3
        Url = 4
        Email = 5
        Picklist = 6
        IntegerField = 7
        DecimalField = 8
        CurrencyField = 9
        DateField = 10
        [Date] = 10
        TimeField = 11
        DateTimeField = 12
        [DateTime] = 12
        AnnualEvent = 13
        DurationField = 14
        FloatField = 15
    End Enum

    Public Enum FieldDescriptorAccess
        ReadAccess
        WriteAccess
    End Enum

    Public Class LengthAttribute
        Inherits Attribute
        Public ReadOnly Property Length As Integer
        Public Sub New(ByVal Length As Integer)
            Me.Length = Length
        End Sub
    End Class

    ''' <summary>
    ''' A field of a record: reads and writes the record's value for its column.
    ''' </summary>
    Public MustInherit Class FieldDescriptor
        Inherits PropertyDescriptor

        Private ReadOnly strDisplayName As String
        Private boolReadOnly As Boolean
        Public ReadOnly Property ColumnName As String
        Public ReadOnly Property TableName As String
        Public ReadOnly Property ACTFieldType As FieldDataType
        Public ReadOnly Property Length As Integer

        Protected Sub New(ByVal DisplayName As String, ByVal ColumnName As String, ByVal TableName As String, ByVal FieldType As FieldDataType, ByVal Length As Integer)
            MyBase.New(DisplayName, New Attribute() {New LengthAttribute(Length), New StringSizeAttribute(Length)})
            strDisplayName = DisplayName
            Me.ColumnName = ColumnName
            Me.TableName = TableName
            ACTFieldType = FieldType
            Me.Length = Length
        End Sub

        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return strDisplayName
            End Get
        End Property

        ''' <summary>
        ''' The column's size in bytes: two a character.
        ''' </summary>
        Public Function GetSize() As Integer
            Return Length * 2
        End Function

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return boolReadOnly
            End Get
        End Property

        Public Sub SetReadOnly(ByVal Value As Boolean)
            boolReadOnly = Value
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(MutableEntity)
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Select Case ACTFieldType
                    Case FieldDataType.Boolean : Return GetType(Boolean)
                    Case FieldDataType.IntegerField : Return GetType(Integer)
                    Case FieldDataType.DecimalField, FieldDataType.CurrencyField, FieldDataType.FloatField : Return GetType(Decimal)
                    Case FieldDataType.DateField, FieldDataType.TimeField, FieldDataType.DateTimeField, FieldDataType.AnnualEvent : Return GetType(Date)
                    Case Else : Return GetType(String)
                End Select
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return CType(component, MutableEntity).GetColumn(ColumnName)
        End Function

        ''' <summary>
        ''' Stores the value converted to the field's type. A read-only field, a value that does not
        ''' convert, or text longer than the column refuses the write.
        ''' </summary>
        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            If boolReadOnly Then Throw New InvalidOperationException("Cannot write to the read-only field " & DisplayName & ".")
            If value IsNot Nothing AndAlso Not (TypeOf value Is String AndAlso CStr(value) = "") Then
                If PropertyType Is GetType(String) AndAlso CStr(value).Length > Length Then
                    Throw New ArgumentException("The value is longer than the " & Length & " characters that " & DisplayName & " holds.")
                End If
                Try
                    value = Convert.ChangeType(value, PropertyType)
                Catch ex As Exception
                    Throw New InvalidCastException("The value for " & DisplayName & " must be of type " & PropertyType.FullName & ".", ex)
                End Try
            End If
            CType(component, MutableEntity).SetColumn(ColumnName, value)
        End Sub

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return False
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return False
        End Function
    End Class

    Public Class FieldDescriptorCollection
        Inherits List(Of FieldDescriptor)
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    Public Class StringSizeAttribute
        Inherits Attribute
        Public ReadOnly Property Size As Integer
        Public Sub New(ByVal Size As Integer)
            Me.Size = Size
        End Sub
    End Class

    Public Class MutableEntityFieldDescriptor
        Inherits Database.FieldDescriptor
        Public Sub New(ByVal DisplayName As String, ByVal ColumnName As String, ByVal TableName As String, ByVal FieldType As Database.FieldDataType, ByVal Length As Integer)
            MyBase.New(DisplayName, ColumnName, TableName, FieldType, Length)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Public Class ContactFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Public Sub New(ByVal DisplayName As String, ByVal ColumnName As String, ByVal FieldType As Database.FieldDataType, ByVal Length As Integer)
            MyBase.New(DisplayName, ColumnName, "TBL_CONTACT", FieldType, Length)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class CompanyFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Public Sub New(ByVal DisplayName As String, ByVal ColumnName As String, ByVal FieldType As Database.FieldDataType, ByVal Length As Integer)
            MyBase.New(DisplayName, ColumnName, "TBL_COMPANY", FieldType, Length)
        End Sub
    End Class
End Namespace

Namespace Act.Framework
    Public Enum RecordType
        Contact = 1
        Company = 2
        ContactGroup = 3
        Opportunity = 4
        OpportunityProduct = 5
    End Enum

    ''' <summary>
    ''' The fields of each kind of record in the host's database.
    ''' </summary>
    Friend Module Schema
        ''' <summary>
        ''' In this stub each kind of record has a fixed list of fields. The host itself reads its
        ''' field definitions from the database, so fields that an administrator adds to contacts,
        ''' companies, groups or opportunities are found there but never in this stub.
        ''' </summary>
        Friend ReadOnly ContactFields As Contacts.ContactFieldDescriptor() = {
            New Contacts.ContactFieldDescriptor("Contact", "FULLNAME", Database.FieldDataType.Character, 128),
            New Contacts.ContactFieldDescriptor("Company", "COMPANYNAME", Database.FieldDataType.Character, 128),
            New Contacts.ContactFieldDescriptor("Title", "JOBTITLE", Database.FieldDataType.Character, 64),
            New Contacts.ContactFieldDescriptor("Address 1", "ADDRESS1", Database.FieldDataType.Character, 64),
            New Contacts.ContactFieldDescriptor("Address 2", "ADDRESS2", Database.FieldDataType.Character, 64),
            New Contacts.ContactFieldDescriptor("Address 3", "ADDRESS3", Database.FieldDataType.Character, 64),
            New Contacts.ContactFieldDescriptor("City", "CITY", Database.FieldDataType.Character, 32),
            New Contacts.ContactFieldDescriptor("State", "STATE", Database.FieldDataType.Character, 16),
            New Contacts.ContactFieldDescriptor("ZIP Code", "ZIP", Database.FieldDataType.Character, 10),
            New Contacts.ContactFieldDescriptor("ID/Status", "IDSTATUS", Database.FieldDataType.Picklist, 32),
            New Contacts.ContactFieldDescriptor("Phone", "PHONE", Database.FieldDataType.Phone, 32),
            New Contacts.ContactFieldDescriptor("Mobile Phone", "MOBILE", Database.FieldDataType.Phone, 32),
            New Contacts.ContactFieldDescriptor("E-mail", "EMAIL", Database.FieldDataType.Email, 128),
            New Contacts.ContactFieldDescriptor("Secondary E-mail", "SECONDARYEMAIL", Database.FieldDataType.Email, 128),
            New Contacts.ContactFieldDescriptor("Newsletter", "NEWSLETTER", Database.FieldDataType.Boolean, 1),
            New Contacts.ContactFieldDescriptor("Visits", "VISITS", Database.FieldDataType.IntegerField, 10),
            New Contacts.ContactFieldDescriptor("Last Meeting", "LASTMEETING", Database.FieldDataType.DateField, 10),
            New Contacts.ContactFieldDescriptor("Edit Date", "EDITDATE", Database.FieldDataType.DateTimeField, 22),
            New Contacts.ContactFieldDescriptor("Create Date", "CREATEDATE", Database.FieldDataType.DateTimeField, 22)}

        Friend ReadOnly CompanyFields As Companies.CompanyFieldDescriptor() = {
            New Companies.CompanyFieldDescriptor("Company", "NAME", Database.FieldDataType.Character, 128),
            New Companies.CompanyFieldDescriptor("Address 1", "ADDRESS1", Database.FieldDataType.Character, 64),
            New Companies.CompanyFieldDescriptor("Address 2", "ADDRESS2", Database.FieldDataType.Character, 64),
            New Companies.CompanyFieldDescriptor("Address 3", "ADDRESS3", Database.FieldDataType.Character, 64),
            New Companies.CompanyFieldDescriptor("City", "CITY", Database.FieldDataType.Character, 32),
            New Companies.CompanyFieldDescriptor("State", "STATE", Database.FieldDataType.Character, 16),
            New Companies.CompanyFieldDescriptor("ZIP Code", "ZIP", Database.FieldDataType.Character, 10),
            New Companies.CompanyFieldDescriptor("Phone", "PHONE", Database.FieldDataType.Phone, 32),
            New Companies.CompanyFieldDescriptor("Web Site", "WEBSITE", Database.FieldDataType.Url, 128),
            New Companies.CompanyFieldDescriptor("Industry", "INDUSTRY", Database.FieldDataType.Picklist, 64),
            New Companies.CompanyFieldDescriptor("Edit Date", "EDITDATE", Database.FieldDataType.DateTimeField, 22),
            New Companies.CompanyFieldDescriptor("Create Date", "CREATEDATE", Database.FieldDataType.DateTimeField, 22)}

        Friend ReadOnly GroupFields As MutableEntityFieldDescriptor() = {
            New MutableEntityFieldDescriptor("Group Name", "NAME", "TBL_GROUP", Database.FieldDataType.Character, 128),
            New MutableEntityFieldDescriptor("Description", "DESCRIPTION", "TBL_GROUP", Database.FieldDataType.Character, 128),
            New MutableEntityFieldDescriptor("Edit Date", "EDITDATE", "TBL_GROUP", Database.FieldDataType.DateTimeField, 22),
            New MutableEntityFieldDescriptor("Create Date", "CREATEDATE", "TBL_GROUP", Database.FieldDataType.DateTimeField, 22)}

        Friend ReadOnly OpportunityFields As MutableEntityFieldDescriptor() = {
            New MutableEntityFieldDescriptor("Opportunity Name", "NAME", "TBL_OPPORTUNITY", Database.FieldDataType.Character, 128),
            New MutableEntityFieldDescriptor("Status", "STATUSNUM", "TBL_OPPORTUNITY", Database.FieldDataType.IntegerField, 10),
            New MutableEntityFieldDescriptor("Stage", "STAGE", "TBL_OPPORTUNITY", Database.FieldDataType.Character, 64),
            New MutableEntityFieldDescriptor("Estimated Close Date", "ESTIMATEDCLOSEDATE", "TBL_OPPORTUNITY", Database.FieldDataType.DateField, 10),
            New MutableEntityFieldDescriptor("Open Date", "OPENDATE", "TBL_OPPORTUNITY", Database.FieldDataType.DateTimeField, 22),
            New MutableEntityFieldDescriptor("Total", "TOTAL", "TBL_OPPORTUNITY", Database.FieldDataType.CurrencyField, 19),
            New MutableEntityFieldDescriptor("Private", "ISPRIVATE", "TBL_OPPORTUNITY", Database.FieldDataType.Boolean, 1),
            New MutableEntityFieldDescriptor("Edit Date", "EDITDATE", "TBL_OPPORTUNITY", Database.FieldDataType.DateTimeField, 22),
            New MutableEntityFieldDescriptor("Create Date", "CREATEDATE", "TBL_OPPORTUNITY", Database.FieldDataType.DateTimeField, 22)}

        Friend Function FieldsOf(ByVal EntityType As Type) As Database.FieldDescriptor()
            If GetType(Contacts.Contact).IsAssignableFrom(EntityType) Then Return ContactFields
            If GetType(Companies.Company).IsAssignableFrom(EntityType) Then Return CompanyFields
            If GetType(Groups.Group).IsAssignableFrom(EntityType) Then Return GroupFields
            If GetType(Opportunities.Opportunity).IsAssignableFrom(EntityType) Then Return OpportunityFields
            ' Any other kind of record gets no fields here, so a field lookup on it finds nothing
            ' in this stub.
            Return New Database.FieldDescriptor() {}
        End Function

        ''' <summary>
        ''' The field named Name, by display name or column name, ignoring case.
        ''' </summary>
        Friend Function FieldNamed(ByVal EntityType As Type, ByVal Name As String) As Database.FieldDescriptor
            For Each objField As Database.FieldDescriptor In FieldsOf(EntityType)
                If String.Equals(objField.DisplayName, Name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(objField.ColumnName, Name, StringComparison.OrdinalIgnoreCase) Then Return objField
            Next
            Return Nothing
        End Function
    End Module
End Namespace
