Imports Act.Framework
Imports CompanyLookupContacts

' Does the host's part and no more: fills the host stand-in with a few records, loads the plug-in
' as the host would, and prints what the load did.
Module Program
    Sub Main()
        ' Sets up two host users (the one passed to the constructor plus Pat Sales) before any
        ' records are made.
        Dim objFramework As New ActFramework("Chris Admin", "chris")
        objFramework.Users.AddUser("Pat Sales", "pat")
        Dim objCompany As Companies.Company = objFramework.Companies.CreateCompany()
        objCompany.Name = "Northwind Traders"
        objCompany("City") = "Boston"
        objCompany.Update()
        For Each strName As String In {"Ann Lee", "Bob Stone", "Cal Reyes"}
            Dim objContact As Contacts.Contact = objFramework.Contacts.CreateContact()
            objContact.FullName = strName
            objContact("Company") = "Northwind Traders"
            objContact("City") = If(strName = "Cal Reyes", "Denver", "Boston")
            objContact.Update()
            ' Cal Reyes gets the company name and the city Denver but is not linked to the
            ' company, so the Boston and company queries below have a contact that differs from
            ' the other two.
            If strName <> "Cal Reyes" Then objCompany.LinkContact(objContact)
        Next
        Dim objGroup As Groups.Group = objFramework.Groups.CreateGroup()
        objGroup("Group Name") = "Key Accounts"
        objGroup.Update()

        Dim objPlugin As New CompanyLookupContactsPlugin
        objPlugin.OnLoad(New Act.UI.ActApplication(objFramework))
        ' A Nothing ACTFM after OnLoad is read as the plug-in not having started.
        If ACTFMFunctions.ACTFM Is Nothing Then
            Console.WriteLine("The plug-in's trial is over: it showed the no-trial screen and did not start.")
        Else
            Console.WriteLine("The plug-in started with the host's database.")
            ' These lookups go through the module's shared ACTFM, so they run only in this branch,
            ' where OnLoad has set it.
            Dim colBoston As Contacts.ContactList = ACTFMFunctions.ACTGetContacts("City", "Boston")
            Console.WriteLine("Contacts in Boston: " & String.Join(", ", colBoston.Cast(Of Contacts.Contact).Select(Function(c) c.FullName)))
            Console.WriteLine("Company named Northwind Traders: " & ACTFMFunctions.ACTGetCompany("Name", "Northwind Traders").Name)
            Console.WriteLine("Groups: " & ACTFMFunctions.ACTGetGroups("Group Name", "Key Accounts").Count)
        End If
        ' Unload runs on both branches, whether or not the plug-in started.
        objPlugin.OnUnLoad()
    End Sub
End Module
