''' <summary>
''' A host database with a few records, and the plug-in loaded into it as the host loads it.
''' </summary>
Public Class Host
    ''' <summary>
    ''' Field initializers run in declaration order. The framework and its users therefore exist
    ''' before the companies, contacts and groups below are created, and all of these exist before
    ''' the constructor body runs.
    ''' </summary>
    Public ReadOnly Framework As New ActFramework("Chris Admin", "chris")
    Public ReadOnly Pat As Users.User = Framework.Users.AddUser("Pat Sales", "pat")
    Public ReadOnly Northwind As Company = NewCompany("Northwind Traders", "Boston", "Retail")
    Public ReadOnly Contoso As Company = NewCompany("Contoso", "Denver", "Software")
    ''' <summary>
    ''' Only H.Ann has Newsletter set, and H.Ann and H.Bob share a city; the lookup tests rely on
    ''' both facts.
    ''' </summary>
    Public ReadOnly Ann As Contact = NewContact("Ann Lee", "Boston", "ann@northwind.example", "Northwind Traders", True)
    Public ReadOnly Bob As Contact = NewContact("Bob Stone", "Boston", "bob@northwind.example", "Northwind Traders", False)
    Public ReadOnly Cal As Contact = NewContact("Cal Reyes", "Denver", "cal@contoso.example", "Contoso", False)
    Public ReadOnly KeyAccounts As Group = NewGroup("Key Accounts")
    Public ReadOnly Prospects As Group = NewGroup("Prospects")
    Public ReadOnly Plugin As New CompanyLookupContacts.CompanyLookupContactsPlugin

    Public Sub New()
        ' The secondary address is set after creation, so the e-mail lookups have a record that
        ' matches only through a second e-mail field.
        Bob("Secondary E-mail") = "bob.home@example.org"
        Bob.Update()
        ' Unloading first clears the shared ACTFM left by an earlier Host. OnLoad then stores this
        ' framework there, which Assert.Same confirms.
        Plugin.OnUnLoad()
        Plugin.OnLoad(New Act.UI.ActApplication(Framework))
        Assert.Same(Framework, ACTFM)
    End Sub

    Private Function NewCompany(ByVal Name As String, ByVal City As String, ByVal Industry As String) As Company
        Dim objCompany As Company = Framework.Companies.CreateCompany()
        objCompany.Name = Name
        ' Fields are set through the record's indexer by display name and are saved only when
        ' Update is called.
        objCompany("City") = City
        objCompany("Industry") = Industry
        objCompany.Update()
        Return objCompany
    End Function

    Private Function NewContact(ByVal Name As String, ByVal City As String, ByVal Email As String, ByVal CompanyName As String, ByVal Newsletter As Boolean) As Contact
        Dim objContact As Contact = Framework.Contacts.CreateContact()
        objContact.FullName = Name
        objContact("City") = City
        objContact("E-mail") = Email
        objContact("Company") = CompanyName
        objContact("Newsletter") = Newsletter
        objContact.Update()
        Return objContact
    End Function

    Private Function NewGroup(ByVal Name As String) As Group
        Dim objGroup As Group = Framework.Groups.CreateGroup()
        objGroup("Group Name") = Name
        objGroup.Update()
        Return objGroup
    End Function

    Public Function NewOpportunity(ByVal Name As String, ByVal Total As Decimal) As Opportunity
        Dim objOpportunity As Opportunity = Framework.Opportunities.CreateOpportunity()
        objOpportunity.Name = Name
        objOpportunity.Amount = Total
        ' Every opportunity made here is linked to H.Ann.
        objOpportunity.SetContacts(New ContactList({Ann}))
        objOpportunity.Update()
        Return objOpportunity
    End Function

    ''' <summary>
    ''' Returns the record names sorted and comma-joined, so assertions made through Names check
    ''' membership, not lookup order. Contacts give their FullName, other records give their NAME
    ''' field, and Nothing yields Nothing.
    ''' </summary>
    Public Shared Function Names(ByVal Records As IEnumerable) As String
        If Records Is Nothing Then Return Nothing
        Return String.Join(",", Records.Cast(Of Object).Select(Function(r) CStr(If(TypeOf r Is Contact, r.FullName, r("NAME")))).OrderBy(Function(n) n))
    End Function
End Class
