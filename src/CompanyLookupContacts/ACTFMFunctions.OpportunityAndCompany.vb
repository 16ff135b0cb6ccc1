' Creates Act! opportunities linked to contacts and merges incoming company data into an existing
' Act! company record. Opportunity creation wraps each property in its own Try block, so a failing
' step is swallowed and the later steps still run. The opportunity is saved once after its core
' fields and again after products, manager, amount and open date. The company merge copies a
' non-blank incoming field only when the stored field is empty or the incoming edit date is later
' than the stored EDITDATE, then saves the record once.
Imports Act


Partial Module ACTFMFunctions
    Public Function ACTCreateOpportunity(ByVal LinkTo As Object, _
                ByVal Name As String, _
                ByVal Probability As Integer, _
                ByVal estCloseDate As Date, _
                ByVal MakeItPrivate As Boolean, _
                ByVal Process As Integer, _
                ByVal Stage As Integer, _
                ByVal OppTotal As Double, _
                Optional ByVal Products() As Act.Framework.Opportunities.Product = Nothing, _
                Optional ByVal ProductQuantity() As Double = Nothing, _
                Optional ByVal RecordManager As String = "") As Act.Framework.Opportunities.Opportunity

        Dim tmpOpp As Act.Framework.Opportunities.Opportunity = Nothing
        ' Process indexes ActiveProcesses and Stage indexes that process's Stages, both
        ' zero-based, so Process 0 and Stage 2 pick the third stage of the first active process;
        ' this lookup sits outside any Try, so a bad index throws to the caller before anything is
        ' created.
        Dim Processes() As Act.Framework.Opportunities.Process = ACTFM.StageManager.ActiveProcesses
        Dim TheProduct As Act.Framework.Opportunities.Product
        Dim TheStage As Act.Framework.Opportunities.Stage = Processes(Process).Stages(Stage)

        Try
            ' If creation fails, tmpOpp stays Nothing, every later Try swallows the resulting null
            ' reference, and the function returns Nothing.
            tmpOpp = ACTFM.Opportunities.CreateOpportunity()
        Catch ex As Exception
        End Try
        Try
            tmpOpp.Name = Name
        Catch ex As Exception
        End Try
        Try
            ' LinkTo is either a ContactList used as it is, or any object with an ID property
            ' (late-bound) that is looked up as a one-element ID array.
            If TypeOf LinkTo Is Act.Framework.Contacts.ContactList Then
                tmpOpp.SetContacts(LinkTo)
            Else
                tmpOpp.SetContacts(ACTFM.Contacts.GetContactsByID(Nothing, {LinkTo.ID}))
            End If
        Catch ex As Exception
        End Try
        Try
            tmpOpp.Status = Act.Framework.Opportunities.OpportunityStatus.Open
        Catch ex As Exception
        End Try
        Try
            tmpOpp.Stage = TheStage
        Catch ex As Exception
        End Try
        Try
            tmpOpp.EstimatedCloseDate = estCloseDate
        Catch ex As Exception
        End Try
        Try
            tmpOpp.IsPrivate = MakeItPrivate
        Catch ex As Exception
        End Try
        Try
            ' Products, manager, Amount and OpenDate are set after this call; a second Update
            ' at the end saves them.
            tmpOpp.Update()
        Catch ex As Exception
        End Try
        Try
            If Products IsNot Nothing Then

                ' ProductQuantity is read in step with Products by the same index, so it needs at
                ' least as many entries as Products.
                For ICnt As Integer = 0 To Products.Length - 1
                    TheProduct = Products(ICnt)
                    tmpOpp.AddProduct(TheProduct, ProductQuantity(ICnt))
                Next

            End If
        Catch ex As Exception
            ' If AddProduct throws, this path builds OpportunityProduct sub-entities instead,
            ' copying Name, Price, ItemNumber and Cost from each product plus its quantity, and
            ' passes them all to UpdateProducts in one call.
            Try
                Dim Prods As New List(Of Object)
                Dim ProductManager As Object = ACTFM.CustomEntities.GetSubEntityManager(Of Act.Framework.Opportunities.OpportunityProduct)("OpportunityProduct")

                Dim NewProduct As Object
                For ICnt As Integer = 0 To Products.Length - 1


                    NewProduct = ProductManager.CreateCustomEntity

                    NewProduct.Name = Products(ICnt).Name
                    NewProduct.Price = Products(ICnt).Price
                    NewProduct.Quantity = ProductQuantity(ICnt)
                    NewProduct.ItemNumber = Products(ICnt).ItemNumber
                    NewProduct.Cost = Products(ICnt).Cost

                    Prods.Add(NewProduct)

                Next
                tmpOpp.UpdateProducts(Prods.ToArray, Nothing)
            Catch ex2 As Exception

            End Try
        End Try
        Try
            Dim Manager As Act.Framework.Users.User

            ' The lookup and the SetManager call sit in separate Try blocks, so a failure in
            ' either leaves the manager unchanged by this call while amount, open date and the
            ' final save still go ahead.
            Manager = ACTFM.Users.GetUser(RecordManager)
            Try
                tmpOpp.SetManager(Manager, ACTFM.Features)
            Catch ex2 As Exception
            End Try
        Catch ex As Exception
        End Try
        Try
            tmpOpp.Amount = OppTotal
        Catch ex As Exception
        End Try
        Try
            ' The open date is the local time of creation, not a parameter.
            tmpOpp.OpenDate = Date.Now
        Catch ex As Exception
        End Try
        Try
            tmpOpp.Update()
        Catch ex As Exception
        End Try
        Return tmpOpp

    End Function
    Public Function ACTUpdateCompany(ByVal Company As Act.Framework.Companies.Company, _
                                 ByVal ACTCompany As ACTCompany) As Act.Framework.Companies.Company


        ' A blank EditDate becomes the minimum date, so CDate below can parse it and the
        ' later-than-stored test can never be true; the incoming values then only fill empty
        ' stored fields.
        If ACTCompany.EditDate = "" Then
            ACTCompany.EditDate = "1/1/0001"
        End If
        ' Name ignores the edit-date rule and is overwritten whenever the incoming name is
        ' non-blank and differs.
        If Trim(ACTCompany.Name) <> "" And Company.Name <> ACTCompany.Name Then
            SetData(Company, "Name", ACTCompany.Name, False, False, False)
        End If
        ' For example, a stored Address1 that is empty is always filled. A stored non-empty
        ' Address1 is replaced only when the incoming EditDate is later than the stored EDITDATE,
        ' such as one day later. If it is older or equal, the stored value is kept.
        If Trim(ACTCompany.Address1) <> "" And (GetData(Company, "Address1", False, False, True) = "" _
        Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Address1", ACTCompany.Address1, False, False, False)
        End If
        If Trim(ACTCompany.Address2) <> "" And (GetData(Company, "Address2", False, False, True) = "" _
        Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Address2", ACTCompany.Address2, False, False, False)
        End If
        If Trim(ACTCompany.Address3) <> "" And (GetData(Company, "Address3", False, False, True) = "" _
        Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Address3", ACTCompany.Address3, False, False, False)
        End If

        If Trim(ACTCompany.City) <> "" And (GetData(Company, "City", False, False, True) = "" _
        Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "City", ACTCompany.City, False, False, False)
        End If

        If Trim(ACTCompany.State) <> "" And (GetData(Company, "State", False, False, True) = "" _
        Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "State", ACTCompany.State, False, False, False)
        End If
        If Trim(ACTCompany.Zip) <> "" And (GetData(Company, "Zip", False, False, True) = "" _
        Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Zip", ACTCompany.Zip, False, False, False)
        End If


        If Trim(ACTCompany.Phone) <> "" And (GetData(Company, "Phone", False, False, True) = "" _
        Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Phone", ACTCompany.Phone, False, False, False)
        End If
        If Trim(ACTCompany.Website) <> "" And (GetData(Company, "Website", False, False, True) = "" _
        Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then
            SetData(Company, "Website", ACTCompany.Website, False, False, False)
        End If


        ' Fields and Values are parallel arrays walked up to FieldCount. Unlike the built-in
        ' fields above, values are tested without Trim, so a value of spaces counts as non-blank.
        If ACTCompany.Fields IsNot Nothing Then

            For ICnt As Integer = 0 To ACTCompany.FieldCount - 1
                If ACTCompany.EditDate <> "" Then
                    If ACTCompany.Values(ICnt) <> "" And (GetData(Company, ACTCompany.Fields(ICnt), False, False, True) = "" _
                    Or CDate(ACTCompany.EditDate) > GetData(Company, "EDITDATE", False, False, True)) Then

                        SetData(Company, ACTCompany.Fields(ICnt), ACTCompany.Values(ICnt), False, False, False)
                    End If

                Else
                    If ACTCompany.Values(ICnt) <> "" And GetData(Company, ACTCompany.Fields(ICnt), False, False, True) = "" _
                    Then

                        SetData(Company, ACTCompany.Fields(ICnt), ACTCompany.Values(ICnt), False, False, False)
                    End If

                End If

            Next
        End If

        ' All SetData changes are saved here in one Update, and the same Company object that was
        ' passed in is returned.
        Company.Update()

        Return Company
    End Function
End Module
