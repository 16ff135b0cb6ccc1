' Stand-in for the CRM host's SDK: lookups that filter the records in memory by the criteria
' they are given (operators, And/Or and parentheses) and order them as asked.
Imports Act.Framework.Database
Imports Act.Framework.MutableEntities
Imports Act.Shared.Collections

Namespace Act.Framework.MetaData
    Public Enum DataTypeEnum
        Text
        Email
        Number
        [Date]
        YesNo
    End Enum

    Public Class DataType
        Public Property DataTypeEnum As DataTypeEnum
    End Class

    Public Class Entity
        Public Property Name As String
        Friend Fields As FieldDescriptor()
    End Class

    Public Class SchemaMetaData
        Friend Shared ReadOnly Entities As Entity() = {
            New Entity With {.Name = "CONTACT", .Fields = Schema.ContactFields},
            New Entity With {.Name = "COMPANY", .Fields = Schema.CompanyFields},
            New Entity With {.Name = "GROUP", .Fields = Schema.GroupFields},
            New Entity With {.Name = "OPPORTUNITY", .Fields = Schema.OpportunityFields}}

        Public Function EntityByName(ByVal Name As String) As Entity
            Return Entities.FirstOrDefault(Function(e) String.Equals(e.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class
End Namespace

Namespace Act.Framework.Lookups
    Public Enum LogicalOperator As Byte
        None = 0
        [End] = 0
        EndParen = 0
        [And] = 1
        [Or] = 2
    End Enum

    Public Enum OperatorEnum
        EqualTo = 0
        IsEqualTo = 0
        NotEqualTo = 1
        Contains = 2
        StartsWith = 3
        EndsWith = 4
        GreaterThan = 5
        GreaterThanOrEqualTo = 6
        LessThan = 7
        LessThanOrEqualTo = 8
        Between = 9
        OnOrAfter = 10
        OnOrBefore = 11
        WithinLast = 12
        WithinNext = 13
        OlderThan = 15
        Older = 15
        Before = 15
        AfterNext = 16
        After = 16
        MonthEquals = 17
        Month = 17
        DayEquals = 18
        Day = 18
        YearEquals = 19
        Year = 19
        ContainsData = 100
        HasData = 100
        IsNotBlank = 100
        DoesNotContainData = 101
        DoesNotHaveData = 101
        IsBlank = 101
    End Enum

    ''' <summary>
    ''' Values that stand for no value, or for yes and no.
    ''' </summary>
    Public Enum ValueEnum
        [Nothing] = 0
        Empty = 0
        ContainsData = 0
        GetsData = 0
        [True] = 1
        Yes = 1
        OptionOn = 1
        [False] = 2
        No = 2
        OptionOff = 2
    End Enum

    Public Class Table
        Public Property Name As String
    End Class

    Public Class Column
        Public Property Name As String
        Public Property Length As Integer
        Public Property DataType As MetaData.DataType
    End Class

    ''' <summary>
    ''' A field that criteria can test.
    ''' </summary>
    Public Class CriteriaColumn
        Friend ReadOnly Field As FieldDescriptor
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Column As Column
        Friend Sub New(ByVal Field As FieldDescriptor)
            Me.Field = Field
            Table = New Table With {.Name = Field.TableName}
            Dim intType As MetaData.DataTypeEnum = MetaData.DataTypeEnum.Text
            Select Case Field.ACTFieldType
                Case FieldDataType.Email : intType = MetaData.DataTypeEnum.Email
                Case FieldDataType.Boolean : intType = MetaData.DataTypeEnum.YesNo
                Case FieldDataType.DateField, FieldDataType.DateTimeField, FieldDataType.TimeField, FieldDataType.AnnualEvent : intType = MetaData.DataTypeEnum.Date
                Case FieldDataType.IntegerField, FieldDataType.DecimalField, FieldDataType.CurrencyField, FieldDataType.FloatField : intType = MetaData.DataTypeEnum.Number
            End Select
            Column = New Column With {.Name = Field.ColumnName, .Length = Field.Length, .DataType = New MetaData.DataType With {.DataTypeEnum = intType}}
        End Sub
        Public ReadOnly Property DisplayName As String
            Get
                Return Field.DisplayName
            End Get
        End Property
    End Class

    Public Class Criteria
        Public Property LogicalOperator As LogicalOperator
        Public Property LeftParens As Byte
        Public Property RightParens As Byte
        Public Property Column As CriteriaColumn
        Public Property [Operator] As OperatorEnum
        Public Property Value As Object

        Public Sub New(ByVal LogicalOperator As LogicalOperator, ByVal LeftParens As Byte, ByVal RightParens As Byte, ByVal Column As CriteriaColumn, ByVal [Operator] As OperatorEnum, ByVal Value As Object)
            Me.LogicalOperator = LogicalOperator
            Me.LeftParens = LeftParens
            Me.RightParens = RightParens
            Me.Column = Column
            Me.Operator = [Operator]
            Me.Value = Value
        End Sub

        ''' <summary>
        ''' Whether the record's value of the column meets this criterion.
        ''' </summary>
        Friend Function IsMetBy(ByVal Record As MutableEntity) As Boolean
            Dim objValue As Object = Column.Field.GetValue(Record)
            Dim boolBlank As Boolean = objValue Is Nothing OrElse objValue.ToString.Trim = ""
            Select Case [Operator]
                Case OperatorEnum.ContainsData : Return Not boolBlank
                Case OperatorEnum.DoesNotContainData : Return boolBlank
            End Select
            If TypeOf Value Is ValueEnum OrElse TypeOf Value Is Boolean Then
                Dim boolWanted As Boolean = If(TypeOf Value Is Boolean, CBool(Value), CType(Value, ValueEnum) = ValueEnum.True)
                If TypeOf Value Is ValueEnum AndAlso CType(Value, ValueEnum) = ValueEnum.Empty Then Return boolBlank = ([Operator] <> OperatorEnum.NotEqualTo)
                Dim boolIs As Boolean = Not boolBlank AndAlso CBool(objValue)
                Return (boolIs = boolWanted) = ([Operator] <> OperatorEnum.NotEqualTo)
            End If
            Dim strWanted As String = If(Value Is Nothing, "", Value.ToString)
            Select Case [Operator]
                Case OperatorEnum.WithinLast, OperatorEnum.WithinNext, OperatorEnum.OlderThan, OperatorEnum.AfterNext
                    If boolBlank Then Return False
                    Dim dtValue As Date = CDate(objValue).Date
                    Dim intDays As Integer = CInt(Val(strWanted))
                    Select Case [Operator]
                        Case OperatorEnum.WithinLast : Return dtValue >= Today.AddDays(-intDays) AndAlso dtValue <= Today
                        Case OperatorEnum.WithinNext : Return dtValue >= Today AndAlso dtValue <= Today.AddDays(intDays)
                        Case OperatorEnum.OlderThan : Return dtValue < Today.AddDays(-intDays)
                        Case Else : Return dtValue > Today.AddDays(intDays)
                    End Select
                Case OperatorEnum.MonthEquals, OperatorEnum.DayEquals, OperatorEnum.YearEquals
                    If boolBlank Then Return False
                    Dim dtValue As Date = CDate(objValue)
                    Dim intPart As Integer = If([Operator] = OperatorEnum.MonthEquals, dtValue.Month, If([Operator] = OperatorEnum.DayEquals, dtValue.Day, dtValue.Year))
                    Return intPart = CInt(Val(strWanted))
                Case OperatorEnum.Contains : Return Not boolBlank AndAlso objValue.ToString.IndexOf(strWanted, StringComparison.OrdinalIgnoreCase) >= 0
                Case OperatorEnum.StartsWith : Return Not boolBlank AndAlso objValue.ToString.StartsWith(strWanted, StringComparison.OrdinalIgnoreCase)
                Case OperatorEnum.EndsWith : Return Not boolBlank AndAlso objValue.ToString.EndsWith(strWanted, StringComparison.OrdinalIgnoreCase)
                Case OperatorEnum.Between
                    Dim colBounds() As String = strWanted.Split(";"c)
                    Return Not boolBlank AndAlso Compare(objValue, colBounds(0)) >= 0 AndAlso Compare(objValue, colBounds(colBounds.Length - 1)) <= 0
            End Select
            Dim intCompare As Integer = If(boolBlank, If(strWanted = "", 0, -1), Compare(objValue, strWanted))
            Select Case [Operator]
                Case OperatorEnum.EqualTo : Return intCompare = 0
                Case OperatorEnum.NotEqualTo : Return intCompare <> 0
                Case OperatorEnum.GreaterThan : Return Not boolBlank AndAlso intCompare > 0
                Case OperatorEnum.GreaterThanOrEqualTo, OperatorEnum.OnOrAfter : Return Not boolBlank AndAlso intCompare >= 0
                Case OperatorEnum.LessThan : Return Not boolBlank AndAlso intCompare < 0
                Case OperatorEnum.LessThanOrEqualTo, OperatorEnum.OnOrBefore : Return Not boolBlank AndAlso intCompare <= 0
            End Select
            Throw New NotSupportedException("The operator " & [Operator].ToString & " is not supported.")
        End Function

        ''' <summary>
        ''' Compares a stored value with criterion text in the stored value's own type: dates as
        ''' dates (a date without a time matches the whole day), numbers as numbers, text ignoring
        ''' case.
        ''' </summary>
        Private Shared Function Compare(ByVal Stored As Object, ByVal Wanted As String) As Integer
            If TypeOf Stored Is Date Then
                Dim dtWanted As Date = CDate(Wanted)
                Dim dtStored As Date = CDate(Stored)
                If dtWanted.TimeOfDay = TimeSpan.Zero Then dtStored = dtStored.Date
                Return dtStored.CompareTo(dtWanted)
            ElseIf TypeOf Stored Is Decimal OrElse TypeOf Stored Is Integer OrElse TypeOf Stored Is Double Then
                Return CDec(Stored).CompareTo(CDec(Val(Wanted)))
            ElseIf TypeOf Stored Is Boolean Then
                Return If(CBool(Stored) = CBool(If(IsNumeric(Wanted), Val(Wanted) <> 0, Wanted.Trim.ToUpper = "TRUE" OrElse Wanted.Trim.ToUpper = "YES")), 0, 1)
            End If
            Return String.Compare(Stored.ToString, Wanted, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Whether the record meets the criteria as a whole: And binds before Or, and parentheses
        ''' group. Slots left Nothing are passed over; no criteria at all match every record.
        ''' </summary>
        Friend Shared Function AreMetBy(ByVal Criteria() As Criteria, ByVal Record As MutableEntity) As Boolean
            Dim colTokens As New List(Of Object)
            For Each objCriteria As Criteria In Criteria.Where(Function(c) c IsNot Nothing)
                If colTokens.Count > 0 AndAlso TypeOf colTokens.Last Is Boolean OrElse colTokens.Count > 0 AndAlso colTokens.Last.Equals(")") Then colTokens.Add(Lookups.LogicalOperator.And)
                For i As Integer = 1 To objCriteria.LeftParens : colTokens.Add("(") : Next
                colTokens.Add(objCriteria.IsMetBy(Record))
                For i As Integer = 1 To objCriteria.RightParens : colTokens.Add(")") : Next
                If objCriteria.LogicalOperator <> Lookups.LogicalOperator.None Then colTokens.Add(objCriteria.LogicalOperator)
            Next
            If colTokens.Count = 0 Then Return True
            Dim intAt As Integer = 0
            Return Expression(colTokens, intAt)
        End Function

        Private Shared Function Expression(ByVal Tokens As List(Of Object), ByRef At As Integer) As Boolean
            Dim boolResult As Boolean = Term(Tokens, At)
            Do While At + 1 < Tokens.Count AndAlso Tokens(At).Equals(Lookups.LogicalOperator.Or)
                At += 1
                boolResult = Term(Tokens, At) Or boolResult
            Loop
            Return boolResult
        End Function

        Private Shared Function Term(ByVal Tokens As List(Of Object), ByRef At As Integer) As Boolean
            Dim boolResult As Boolean = Factor(Tokens, At)
            Do While At + 1 < Tokens.Count AndAlso Tokens(At).Equals(Lookups.LogicalOperator.And)
                At += 1
                boolResult = Factor(Tokens, At) And boolResult
            Loop
            Return boolResult
        End Function

        Private Shared Function Factor(ByVal Tokens As List(Of Object), ByRef At As Integer) As Boolean
            If At >= Tokens.Count Then Return True
            Dim objToken As Object = Tokens(At)
            At += 1
            If objToken.Equals("(") Then
                Dim boolResult As Boolean = Expression(Tokens, At)
                If At < Tokens.Count AndAlso Tokens(At).Equals(")") Then At += 1
                Return boolResult
            End If
            If TypeOf objToken Is Boolean Then Return CBool(objToken)
            Return Factor(Tokens, At)
        End Function
    End Class

    ''' <summary>
    ''' The records that met a lookup's criteria, to be fetched in the order asked.
    ''' </summary>
    Public Class Lookup(Of T As MutableEntity)
        Protected ReadOnly Found As List(Of T)
        Friend Sub New(ByVal Records As IEnumerable(Of T), ByVal Criteria() As Criteria)
            Found = Records.Where(Function(r) Lookups.Criteria.AreMetBy(Criteria, r)).ToList
        End Sub
    End Class

    Public Class ContactLookup
        Inherits Lookup(Of Contacts.Contact)
        Friend Sub New(ByVal Records As IEnumerable(Of Contacts.Contact), ByVal Criteria() As Criteria)
            MyBase.New(Records, Criteria)
        End Sub
        Public Function GetContacts(Optional ByVal Sort() As SortCriteria = Nothing) As Contacts.ContactList
            Return New Contacts.ContactList(SortCriteria.Sort(Found, Sort))
        End Function
    End Class

    Public Class CompanyLookup
        Inherits Lookup(Of Companies.Company)
        Friend Sub New(ByVal Records As IEnumerable(Of Companies.Company), ByVal Criteria() As Criteria)
            MyBase.New(Records, Criteria)
        End Sub
        Public Function GetCompanies(ByVal Sort() As SortCriteria) As Companies.CompanyList
            Return New Companies.CompanyList(SortCriteria.Sort(Found, Sort))
        End Function
    End Class

    Public Class GroupLookup
        Inherits Lookup(Of Groups.Group)
        Friend Sub New(ByVal Records As IEnumerable(Of Groups.Group), ByVal Criteria() As Criteria)
            MyBase.New(Records, Criteria)
        End Sub
        Public Function GetGroups(Optional ByVal Sort() As SortCriteria = Nothing) As Groups.GroupList
            Return New Groups.GroupList(SortCriteria.Sort(Found, Sort))
        End Function
    End Class

    Public Class OpportunityLookup
        Inherits Lookup(Of Opportunities.Opportunity)
        Friend Sub New(ByVal Records As IEnumerable(Of Opportunities.Opportunity), ByVal Criteria() As Criteria)
            MyBase.New(Records, Criteria)
        End Sub
        Public Function GetOpportunities(ByVal Sort() As SortCriteria) As Opportunities.OpportunityList
            Return New Opportunities.OpportunityList(SortCriteria.Sort(Found, Sort))
        End Function
    End Class

    Public Class LookupManager
        Private ReadOnly Framework As ActFramework
        Friend Sub New(ByVal Framework As ActFramework)
            Me.Framework = Framework
        End Sub

        Public Function GetEntities() As MetaData.Entity()
            Return MetaData.SchemaMetaData.Entities
        End Function

        Public Function GetColumnsByEntity(ByVal Entity As MetaData.Entity) As CriteriaColumn()
            Return Entity.Fields.Select(Function(f) New CriteriaColumn(f)).ToArray
        End Function

        Public Function GetCriteriaColumn(ByVal Field As FieldDescriptor) As CriteriaColumn
            If Field Is Nothing Then Return Nothing
            Return New CriteriaColumn(Field)
        End Function

        ''' <summary>
        ''' The column of that table and column name, ignoring case; Nothing when there is none.
        ''' </summary>
        Public Function GetCriteriaColumn(ByVal TableName As String, ByVal ColumnName As String, Optional ByVal IncludeHidden As Boolean = False) As CriteriaColumn
            For Each objEntity As MetaData.Entity In MetaData.SchemaMetaData.Entities
                For Each objField As FieldDescriptor In objEntity.Fields
                    If String.Equals(objField.TableName, TableName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(objField.ColumnName, ColumnName, StringComparison.OrdinalIgnoreCase) Then Return New CriteriaColumn(objField)
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' In this stub, IncludePrivate and IncludeUsers are ignored and every record from
        ''' Contacts.All is tested against the criteria, whereas the host's SDK uses these flags to
        ''' decide whether private contacts and user records are included.
        ''' </summary>
        Public Function LookupContactsReplace(ByVal Criteria() As Criteria, ByVal IncludePrivate As Boolean, ByVal IncludeUsers As Boolean) As ContactLookup
            Return New ContactLookup(Framework.Contacts.All(), Criteria)
        End Function

        Public Function LookupCompaniesReplace(ByVal Criteria() As Criteria) As CompanyLookup
            Return New CompanyLookup(Framework.Companies.All(), Criteria)
        End Function

        Public Function LookupGroupsReplace(ByVal Criteria() As Criteria) As GroupLookup
            Return New GroupLookup(Framework.Groups.All(), Criteria)
        End Function

        Public Function LookupGroupsReplace(ByVal Value As Object, ByVal [Operator] As OperatorEnum, ByVal Column As CriteriaColumn) As GroupLookup
            Return LookupGroupsReplace({New Criteria(LogicalOperator.None, 0, 0, Column, [Operator], Value)})
        End Function

        Public Function LookupOpportunitiesReplace(ByVal Criteria() As Criteria) As OpportunityLookup
            Return New OpportunityLookup(Framework.Opportunities.All(), Criteria)
        End Function
    End Class
End Namespace
