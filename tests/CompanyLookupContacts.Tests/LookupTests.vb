''' <summary>
''' Exercises the plug-in's lookups for contacts, companies, groups and opportunities against the
''' records a fresh Host creates. Most lookups take parallel arrays of fields, values, joins,
''' operators and open and close parenthesis counts, with one entry per criterion. The tests pin how
''' those arrays combine, how a blank value or a blank field is handled, and when Nothing comes back
''' rather than an empty list. The Xml helper writes the same criteria as text for the XML variants.
''' </summary>
Public Class LookupTests
    Private ReadOnly H As New Host

    ''' <summary>
    ''' Each row needs six entries, placed in order into the L, F, O, V, R and J elements, with N
    ''' fixed to x. Values are concatenated without escaping, so they must not contain XML markup
    ''' characters.
    ''' </summary>
    Private Shared Function Xml(ParamArray Rows()() As String) As String
        Dim sb As New Text.StringBuilder("<Criteria>")
        For Each colRow As String() In Rows
            sb.Append("<Row><L>" & colRow(0) & "</L><N>x</N><F>" & colRow(1) & "</F><O>" & colRow(2) & "</O><V>" & colRow(3) & "</V><R>" & colRow(4) & "</R><J>" & colRow(5) & "</J></Row>")
        Next
        Return sb.Append("</Criteria>").ToString
    End Function

    <Fact>
    Public Sub ACTGetContactFindsTheFirstMatchOrNothing()
        ' When several contacts match, the first match is returned; no match gives Nothing.
        Assert.Equal(H.Cal.ID, ACTGetContact("City", "Denver").ID)
        Assert.Null(ACTGetContact("E-mail", "nobody@example.org"))
        ' Both pairs must match: Boston alone would also fit H.Ann.
        Assert.Equal(H.Bob.ID, ACTGetContact({"City", "E-mail"}, New Object() {"Boston", "bob@northwind.example"}).ID)
        ' Non-string values such as True match a yes/no field.
        Assert.Equal(H.Ann.ID, ACTGetContact("Newsletter", True).ID)
        Assert.Equal(H.Bob.ID, ACTGetContact({"Newsletter", "City"}, New Object() {False, "Boston"}).ID)
    End Sub

    <Fact>
    Public Sub ACTGetContactsBySingleField()
        Assert.Equal("Ann Lee,Bob Stone", Host.Names(ACTGetContacts("City", "Boston")))
        ' The optional operator replaces equality, here with a prefix match.
        Assert.Equal("Cal Reyes", Host.Names(ACTGetContacts("City", "Den", OperatorEnum.StartsWith)))
        Assert.Equal("Ann Lee", Host.Names(ACTGetContacts("Newsletter", True)))
        ' A sort array passed in sets the result order, so descending contact name puts H.Bob
        ' first.
        Dim colSorted As ContactList = ACTGetContacts("City", "Boston", ACTGetSortCriteriaDesc("Contact", "Contact"))
        Assert.Equal({"Bob Stone", "Ann Lee"}, colSorted.Cast(Of Contact).Select(Function(c) c.FullName))
    End Sub

    <Fact>
    Public Sub ACTGetContactsJoinsCriteriaWithAndOrAndParentheses()
        Dim colFields As String() = {"City", "City", "E-mail"}
        Dim colValues As Object() = {"Denver", "Boston", "ann@northwind.example"}
        Dim colJoins As LogicalOperator() = {LogicalOperator.Or, LogicalOperator.And, LogicalOperator.None}
        Dim colOps As OperatorEnum() = {OperatorEnum.EqualTo, OperatorEnum.EqualTo, OperatorEnum.EqualTo}
        ' With no parentheses, And binds before Or. The criteria read as Denver Or (Boston And the
        ' address of H.Ann), which finds H.Cal and H.Ann.
        Assert.Equal("Ann Lee,Cal Reyes", Host.Names(ACTGetContacts(colFields, colValues, colJoins, colOps, {0, 0, 0}, {0, 0, 0})))
        ' Opening a parenthesis on the first row and closing it on the second gives (Denver Or
        ' Boston) And the address of H.Ann, which leaves only H.Ann.
        Assert.Equal("Ann Lee", Host.Names(ACTGetContacts(colFields, colValues, colJoins, colOps, {1, 0, 0}, {0, 1, 0})))
        Assert.Equal("Ann Lee,Bob Stone", Host.Names(ACTGetContacts({"City"}, New Object() {"Boston"}, {LogicalOperator.None}, {OperatorEnum.EqualTo}, {0}, {0}, ACTGetSortCriteria("Contact", "Contact"))))
        ' A field name of only spaces makes the whole lookup return Nothing.
        Assert.Null(ACTGetContacts({"City", " "}, New Object() {"Boston", "x"}, colJoins, colOps, {0, 0}, {0, 0}))
        ' A criterion whose field has no column is left out instead of reusing the one before.
        Dim colAnd As LogicalOperator() = {LogicalOperator.And, LogicalOperator.None}
        Assert.Equal("Ann Lee,Bob Stone", Host.Names(ACTGetContacts({"City", "Secondary Phone"}, New Object() {"Boston", "555"}, colAnd, {OperatorEnum.EqualTo, OperatorEnum.EqualTo}, {0, 0}, {0, 0})))
        Assert.Equal("Ann Lee,Bob Stone", Host.Names(ACTGetContacts({"City", "No Such Field"}, New Object() {"Boston", ""}, colAnd, {OperatorEnum.EqualTo, OperatorEnum.EqualTo}, {0, 0}, {0, 0})))
    End Sub

    <Fact>
    Public Sub ABlankValueSearchesForRecordsWithoutData()
        Dim colOps As OperatorEnum() = {OperatorEnum.EqualTo}
        ' A blank value with EqualTo searches for records with no data. The operator array is
        ' changed in place to DoesNotContainData, so the caller sees the rewritten operator
        ' afterwards.
        Assert.Equal("Ann Lee,Bob Stone,Cal Reyes,Chris Admin,Pat Sales", Host.Names(ACTGetContacts({"Mobile Phone"}, New Object() {""}, {LogicalOperator.None}, colOps, {0}, {0})))
        Assert.Equal(OperatorEnum.DoesNotContainData, colOps(0))
        ' False also matches contacts whose Newsletter was never set, including the contacts for
        ' the two users.
        Assert.Equal("Bob Stone,Cal Reyes,Chris Admin,Pat Sales", Host.Names(ACTGetContacts({"Newsletter"}, New Object() {False}, {LogicalOperator.None}, {OperatorEnum.EqualTo}, {0}, {0})))
        Dim colCompanyOps As OperatorEnum() = {OperatorEnum.EqualTo}
        ' For companies, the blank-value rewrite turns EqualTo into IsNotBlank in the caller's
        ' array, so both companies, each of which has an industry, are found.
        Assert.Equal("Contoso,Northwind Traders", Host.Names(ACTGetCompanies({"Industry"}, {""}, {LogicalOperator.None}, colCompanyOps, {0}, {0})))
        Assert.Equal(OperatorEnum.IsNotBlank, colCompanyOps(0))
        ' IsBlank passed directly finds no company, since both companies have an industry.
        Assert.Equal(0, ACTGetCompanies("Industry", "", OperatorEnum.IsBlank).Count)
        ' Neither group has a description, so both match the blank value.
        Assert.Equal(2, ACTGetGroups({"Description"}, {""}, {LogicalOperator.None}, {OperatorEnum.EqualTo}, {0}, {0}).Count)
    End Sub

    <Fact>
    Public Sub ACTGetContactsCriteriaBuildsTheSameLookup()
        Dim colCriteria As Criteria() = ACTGetContactsCriteria({"City", "E-mail"}, New Object() {"Boston", "bob"}, {LogicalOperator.And, LogicalOperator.And}, {OperatorEnum.EqualTo, OperatorEnum.StartsWith}, {0, 0}, {0, 0})
        ' The last criterion's join is forced to None, whatever the caller passed.
        Assert.Equal(LogicalOperator.None, colCriteria(1).LogicalOperator)
        ' The built criteria can be handed straight to the host's contact lookup.
        Assert.Equal("Bob Stone", Host.Names(ACTFM.Lookups.LookupContactsReplace(colCriteria, True, True).GetContacts()))
        ' A blank field name gives Nothing instead of a criteria array.
        Assert.Null(ACTGetContactsCriteria({""}, New Object() {"x"}, {LogicalOperator.None}, {OperatorEnum.EqualTo}, {0}, {0}))
    End Sub

    <Fact>
    Public Sub XmlCriteriaFindTheirRecords()
        ' XML criteria use the operator's display text, such as Equal To, and End as the last
        ' join.
        Assert.Equal("Ann Lee,Cal Reyes", Host.Names(ACTGetContactsXML(Xml({"", "City", "Equal To", "Denver", "", "Or"}, {"", "E-mail", "Starts With", "ann", "", "End"}))))
        Assert.Equal("Contoso", Host.Names(ACTGetCompaniesXML(Xml({"", "Industry", "Contains", "soft", "", "End"}))))
        ' The same field can appear in several rows joined by Or.
        Assert.Equal("Key Accounts,Prospects", Host.Names(ACTGetGroupsXML(Xml({"", "Group Name", "Starts With", "Key", "", "Or"}, {"", "Group Name", "Ends With", "pects", "", "End"}))))
        H.NewOpportunity("Big Deal", 1000)
        H.NewOpportunity("Small Deal", 50)
        Assert.Equal("Small Deal", Host.Names(ACTGetOpportunitiesXML(Xml({"", "Opportunity Name", "Starts With", "Small", "", "End"}))))
    End Sub

    <Fact>
    Public Sub ACTGetContactsByEmailMatchesEveryEmailField()
        ' Each address in the list is looked up, and a contact matching any of them is returned.
        Assert.Equal("Ann Lee,Cal Reyes", Host.Names(ACTGetContactsByEmail(New ArrayList({"ann@northwind.example", "cal@contoso.example"}), True, False, False)))
        ' With the last flag set, an address held in the secondary e-mail field finds its contact.
        Assert.Equal("Bob Stone", Host.Names(ACTGetContactsByEmail(New ArrayList({"bob.home@example.org"}), True, False, True)))
        ' A Nothing list gives an empty result rather than Nothing.
        Assert.Equal(0, ACTGetContactsByEmail(Nothing, True, False, True).Count)
        ' Secondary E-mail is among the fields returned as secondary lookup fields.
        Assert.Contains("Secondary E-mail", ACTGetSecondaryLookupFields().Select(Function(c) c.DisplayName))
    End Sub

    <Fact>
    Public Sub CompanyLookups()
        Assert.Equal(H.Contoso.ID, ACTGetCompany("Name", "Contoso").ID)
        Assert.Null(ACTGetCompany("Name", "Fabrikam"))
        Assert.Equal("Northwind Traders", Host.Names(ACTGetCompanies("City", "Boston")))
        ' Or finds a company that meets either criterion: one company matches Boston and the other
        ' matches Software.
        Dim colBoth As CompanyList = ACTGetCompanies({"City", "Industry"}, {"Boston", "Software"}, {LogicalOperator.Or, LogicalOperator.None}, {OperatorEnum.EqualTo, OperatorEnum.EqualTo}, {0, 0}, {0, 0})
        Assert.Equal({"Contoso", "Northwind Traders"}, colBoth.Cast(Of Company).Select(Function(c) c.Name))
        ' And needs a single company to match both criteria, so the result is empty but not
        ' Nothing.
        Assert.Equal(0, ACTGetCompanies({"City", "Industry"}, {"Boston", "Software"}, {LogicalOperator.And, LogicalOperator.None}, {OperatorEnum.EqualTo, OperatorEnum.EqualTo}, {0, 0}, {0, 0}).Count)
        Assert.Null(ACTGetCompanies({""}, {"x"}, {LogicalOperator.None}, {OperatorEnum.EqualTo}, {0}, {0}))
    End Sub

    <Fact>
    Public Sub GroupLookups()
        Assert.Equal("Key Accounts", Host.Names(ACTGetGroups("Group Name", "Key Accounts")))
        Assert.Equal("Key Accounts,Prospects", Host.Names(ACTGetGroups({"Group Name", "Group Name"}, {"Key Accounts", "Prospects"}, {LogicalOperator.Or, LogicalOperator.None}, {OperatorEnum.EqualTo, OperatorEnum.EqualTo}, {0, 0}, {0, 0})))
        Assert.Equal("", Host.Names(ACTGetGroups({"Group Name", "Group Name"}, {"Key Accounts", "Prospects"}, {LogicalOperator.And, LogicalOperator.None}, {OperatorEnum.EqualTo, OperatorEnum.EqualTo}, {0, 0}, {0, 0})))
    End Sub

    <Fact>
    Public Sub OpportunityLookups()
        Dim objBig As Opportunity = H.NewOpportunity("Big Deal", 1000)
        H.NewOpportunity("Small Deal", 50)
        Assert.Equal("Big Deal", Host.Names(ACTGetOpportunities({"Opportunity Name"}, New Object() {"Big Deal"})))
        ' The value is text, yet GreaterThan compares it as a number against Total: 1000 passes
        ' and 50 does not.
        Assert.Equal("Big Deal", Host.Names(ACTGetOpportunities({"Total"}, New Object() {"500"}, {LogicalOperator.None}, {OperatorEnum.GreaterThan}, {0}, {0})))
        objBig.IsPrivate = True
        objBig.Update()
        ' The Private field takes the text True.
        Assert.Equal("Big Deal", Host.Names(ACTGetOpportunities({"Opportunity Name", "Private"}, New Object() {"Deal", "True"}, {LogicalOperator.And, LogicalOperator.None}, {OperatorEnum.Contains, OperatorEnum.EqualTo}, {0, 0}, {0, 0})))
        ' Nothing for both arrays returns every opportunity, as an array.
        Assert.Equal(2, ACTGetOpportunities(Nothing, Nothing).Length)
        ' No match gives an empty array.
        Assert.Empty(ACTGetOpportunities({"Opportunity Name"}, New Object() {"None"}))
        ' Sorting by opportunity name descending puts the Small entry before the Big one.
        Dim colFound As OpportunityList = ACTGetOpportunities({"Opportunity Name", "Opportunity Name"}, New Object() {"Big", "Small"}, {LogicalOperator.Or, LogicalOperator.None}, {OperatorEnum.StartsWith, OperatorEnum.StartsWith}, {0, 0}, {0, 0}, ACTGetSortCriteriaDesc("Opportunity Name", "Opportunity"))
        Assert.Equal({"Small Deal", "Big Deal"}, colFound.Cast(Of Opportunity).Select(Function(o) o.Name))
        ' A blank field name gives Nothing here as well.
        Assert.Null(ACTGetOpportunities({" "}, New Object() {"x"}, {LogicalOperator.None}, {OperatorEnum.EqualTo}, {0}, {0}))
    End Sub
End Class
