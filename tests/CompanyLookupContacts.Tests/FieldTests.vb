Imports Act.Framework.Activities
Imports Act.Framework.Database

Public Class FieldTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts from a fresh
    ''' Host with its own records and a freshly loaded plug-in.
    ''' </summary>
    Private ReadOnly H As New Host

    <Fact>
    Public Sub ACTUpdateContactFillsBlanksAndOverwritesOnlyForALaterEditDate()
        ' H.Ann already has City set to Boston but has no phone or title. With no edit date given,
        ' this record tests both halves of the rule: a blank field is filled and a filled field is
        ' kept.
        Dim objIncoming As New CompanyLookupContacts.ACTContact With {.City = "Chicago", .Phone = "555-0100", .Company = "Contoso", .Fields = {"Title"}, .Values = {"Buyer"}}
        Dim objContact As Contact = ACTUpdateContact(H.Ann, objIncoming)
        Assert.Equal("Boston", GetData(objContact, "City"))
        Assert.Equal("555-0100", GetData(objContact, "Phone"))
        Assert.Equal("Buyer", GetData(objContact, "Title"))
        ' Setting Company on the incoming record links the contact to the company of that name, so
        ' H.Ann then shows up among that company's contacts.
        Assert.Contains("Ann Lee", Host.Names(H.Contoso.GetContacts(Nothing)))
        ' An edit date a day in the past still counts as older than the stored record, so City
        ' stays Boston.
        objIncoming.EditDate = Now.AddDays(-1).ToString
        Assert.Equal("Boston", GetData(ACTUpdateContact(H.Ann, objIncoming), "City"))
        ' Only a date after the record's own edit date lets incoming values replace fields that
        ' already hold data, the full name included.
        objIncoming.EditDate = Now.AddDays(1).ToString
        objIncoming.FullName = "Ann Lee-Park"
        ACTUpdateContact(H.Ann, objIncoming)
        ' Reading the contact again by e-mail checks that the overwrite was saved, not just set on
        ' the returned object.
        Dim objSaved As Contact = ACTGetContact("E-mail", "ann@northwind.example")
        Assert.Equal("Chicago", GetData(objSaved, "City"))
        Assert.Equal("Ann Lee-Park", objSaved.FullName)
    End Sub

    <Fact>
    Public Sub ACTUpdateCompanyKeepsTheSameRule()
        ' Companies follow the contact rule: City keeps Boston, while the blank Phone and Website
        ' are filled.
        Dim objIncoming As New CompanyLookupContacts.ACTCompany With {.Name = "Northwind Trading", .City = "Chicago", .Phone = "555-0199", .Website = "northwind.example"}
        ACTUpdateCompany(H.Northwind, objIncoming)
        Dim objSaved As Company = ACTGetCompany("Name", "Northwind Trading")
        Assert.Equal("Boston", GetData(objSaved, "City"))
        Assert.Equal("555-0199", GetData(objSaved, "Phone"))
        Assert.Equal("northwind.example", GetData(objSaved, "Website"))
        objIncoming.EditDate = Now.AddDays(1).ToString
        ' Extra fields go through the parallel Fields and Values arrays, paired by index.
        objIncoming.Fields = {"Industry"}
        objIncoming.Values = {"Wholesale"}
        ACTUpdateCompany(objSaved, objIncoming)
        Assert.Equal("Chicago", GetData(objSaved, "City"))
        Assert.Equal("Wholesale", GetData(ACTGetCompany("Name", "Northwind Trading"), "Industry"))
    End Sub

    <Fact>
    Public Sub GetDataReadsFieldsIDsAndAChildContactsFields()
        Assert.Equal("Boston", GetData(H.Ann, "City"))
        ' ID and ContactID both return the record's ID as a string.
        Assert.Equal(H.Ann.ID.ToString, GetData(H.Ann, "ID"))
        Assert.Equal(H.Ann.ID.ToString, GetData(H.Ann, "ContactID"))
        ' A known field with no data reads as an empty string, while an unknown field name reads
        ' as Nothing, so callers can tell the two apart.
        Assert.Equal("", GetData(H.Ann, "Mobile Phone"))
        Assert.Null(GetData(H.Ann, "No Such Field"))
        ' ReturnString:=False returns the typed value, here a Boolean.
        Assert.Equal(True, GetData(H.Ann, "Newsletter", ReturnString:=False))
        SetData(H.Ann, "Last Meeting", #2026-01-02#)
        ' A date with no time part comes back as its short string, with the midnight time trimmed
        ' off.
        Assert.Equal(#2026-01-02#.ToString.Replace(" 12:00:00 AM", ""), GetData(H.Ann, "Last Meeting"))
        Assert.True(ACTCreateActivity(H.Cal, Now, Now.AddHours(1), ACTFM.Activities.GetActivityType(StandardActivityType.Call), "call"))
        Dim objActivity As Activity = ACTFM.Activities.GetActivitiesForContact(H.Cal, FirstInstanceRestriction.FirstInstance)(0)
        ' The activity has no City of its own, so the value comes from its contact H.Cal, whose
        ' city is Denver.
        Assert.Equal("Denver", GetData(objActivity, "City"))
        Assert.Equal(objActivity.ActivityId.ToString, GetData(objActivity, "ID"))
        ' GetDataNow gives the same answers as GetData for both a plain field and ID.
        Assert.Equal("Boston", GetDataNow(H.Ann, "City", True))
        Assert.Equal(H.Ann.ID.ToString, GetDataNow(H.Ann, "ID", True))
    End Sub

    <Fact>
    Public Sub SetDataWritesConvertsClearsAndRecovers()
        ' With UpdateRecord:=True the change is saved, which the later read by e-mail confirms.
        Assert.True(SetData(H.Ann, "City", "Austin", UpdateRecord:=True))
        Assert.Equal("Austin", GetData(ACTGetContact("E-mail", "ann@northwind.example"), "City"))
        ' An unknown field makes SetData return False rather than throw.
        Assert.False(SetData(H.Ann, "No Such Field", "x"))
        ' Text is converted to the field's type: "12" becomes the number 12, and an empty string
        ' becomes False for the yes/no field.
        SetData(H.Ann, "Visits", "12")
        Assert.Equal(12, GetData(H.Ann, "Visits", ReturnString:=False))
        SetData(H.Ann, "Newsletter", "")
        Assert.Equal(False, GetData(H.Ann, "Newsletter", ReturnString:=False))
        SetData(H.Ann, "City", "")
        Assert.Equal("", GetData(H.Ann, "City"))
        ' The 40 characters are cut to the field length of 32, the same length ACTGetFieldLength
        ' reports for City.
        SetData(H.Ann, "City", New String("x"c, 40))
        Assert.Equal(32, GStr(GetData(H.Ann, "City")).Length)
        ' Marking State read-only does not stop SetData from writing it.
        SetIsReadOnly("State", ACTFMFunctions.EntityType.Contact, True)
        SetData(H.Ann, "State", "TX")
        Assert.Equal("TX", GetData(H.Ann, "State"))
        Dim objField As Object = ACTGetDBFieldObject("Zip", "Contact")
        SetDataWithField(H.Ann, objField, "02101")
        Assert.Equal("02101", objField.GetValue(H.Ann))
        ' A Nothing field is tolerated here and does not throw.
        SetDataWithField(H.Ann, Nothing, "ignored", True)
        Dim objOpportunity As Opportunity = H.NewOpportunity("Big Deal", 1000)
        ' A field descriptor built by hand for a user column on the opportunity table works with
        ' SetDataWithField just like one read from the database.
        Dim objUserField As New Act.Framework.MutableEntities.MutableEntityFieldDescriptor("Region", "USER10", "TBL_OPPORTUNITY", Act.Framework.Database.FieldDataType.Character, 32)
        SetDataWithField(objOpportunity, objUserField, "West")
        Assert.Equal("West", objUserField.GetValue(objOpportunity))
    End Sub

    <Fact>
    Public Sub ValuesAreConvertedByFieldType()
        Dim objDate As Object = ACTGetDBFieldObject("Last Meeting", "Contact")
        ' Dates outside the accepted range return Nothing: the earliest date shown and the
        ' far-future date are both rejected, while the day after the earliest date parses.
        Assert.Null(GetDataAsTypeForField(objDate, #1900-01-01#))
        Assert.Null(GetDataAsTypeForField(objDate, #2300-05-01#))
        Assert.Equal(#1900-01-02#, GetDataAsTypeForField(objDate, "1900-01-02"))
        ' Text that does not parse as the field's type gives Nothing, and so does an empty string
        ' for a number field.
        Assert.Null(GetDataAsTypeForField(objDate, "not a date"))
        ' "yes" maps to True for a yes/no field, and "Won" maps to the OpportunityStatus member of
        ' that name.
        Assert.Equal(True, GetDataAsTypeForField(ACTGetDBFieldObject("Newsletter", "Contact"), "yes"))
        Assert.Equal(7, GetDataAsTypeForField(ACTGetDBFieldObject("Visits", "Contact"), "7"))
        Assert.Null(GetDataAsTypeForField(ACTGetDBFieldObject("Visits", "Contact"), ""))
        Assert.Equal(OpportunityStatus.Won, GetDataAsTypeForField(ACTGetDBFieldObject("Status", "Opportunity"), "Won"))
        Assert.Equal(100D, GetDataAsTypeForField(ACTGetDBFieldObject("Total", "Opportunity"), "100"))
        ' Long maps to Number and Boolean maps to YesNo, while Byte falls through to Character.
        Assert.Equal(FieldType.Number, GetFieldTypeForType(GetType(Long)))
        Assert.Equal(FieldType.YesNo, GetFieldTypeForType(GetType(Boolean)))
        Assert.Equal(FieldType.Character, GetFieldTypeForType(GetType(Byte)))
        ' GetFieldTypeForData works from a value rather than a type, so 1.5 gives Decimal.
        Assert.Equal(FieldType.Decimal, GetFieldTypeForData(1.5))
        Assert.Equal(FieldType.Character, GetFieldTypeForData(5L))
        Assert.Equal(GetType(DateTime), GetTypeForField(objDate))
        Assert.Equal(GetType(Boolean), GetTypeForField(ACTGetDBFieldObject("Newsletter", "Contact")))
        Assert.Equal(GetType(Decimal), GetTypeForField(ACTGetDBFieldObject("Total", "Opportunity")))
        ' An unknown field reports a length of 0 rather than raising an error.
        Assert.Equal(32, ACTGetFieldLength("City", ACTFMFunctions.EntityType.Contact))
        Assert.Equal(0, ACTGetFieldLength("No Such Field", ACTFMFunctions.EntityType.Contact))
    End Sub

    <Fact>
    Public Sub RecordManagersAndSortCriteria()
        ' SetRecordManager accepts either a user's login name or full name, and both resolve to
        ' H.Pat.
        SetRecordManager(H.Ann, "pat")
        Assert.Equal(H.Pat.ID, H.Ann.ManageUserID)
        SetRecordManager(H.Northwind, "Pat Sales")
        Assert.Equal(H.Pat.ID, H.Northwind.ManageUserID)
        ' "Current User" stands for the logged-in user, and a name that matches no user gives
        ' Guid.Empty.
        Assert.Equal(ACTFM.CurrentUser.ID, ACTGetRecordManagerID("Current User"))
        Assert.Equal(H.Pat.ID, ACTGetRecordManagerID("Pat Sales"))
        Assert.Equal(Guid.Empty, ACTGetRecordManagerID("Nobody"))
        Dim colByCity = ACTFM.Contacts.GetContacts(ACTGetSortCriteria("City", "Contact", "Contact"))
        ' The contacts for the two users have no city, so they sort ahead of Boston and Denver.
        ' Within Boston, the second key, the contact name, puts H.Ann before H.Bob.
        Assert.Equal({"Chris Admin", "Pat Sales", "Ann Lee", "Bob Stone", "Cal Reyes"}, colByCity.Cast(Of Contact).Select(Function(c) c.FullName))
        ' A single descending key on the contact name puts the contact for H.Pat first.
        Dim colDesc = ACTFM.Contacts.GetContacts(ACTGetSortCriteriaDesc("Contact", "Contact"))
        Assert.Equal("Pat Sales", colDesc(0).FullName)
        ' The last argument names the entity, so four arguments give three sort keys.
        Assert.Equal(3, ACTGetSortCriteria("City", "Company", "Contact", "Contact").Length)
    End Sub
End Class
