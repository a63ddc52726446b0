' The page's jobs, through the running site; each test signs in to a store of its own.
Public Class PageTests

    ''' <summary>
    ''' Presses Process with the category chosen through the box text, its description and its code.
    ''' The extra name-value pairs come after and override fields in order.
    ''' </summary>
    Private Shared Function Process(ByVal browser As Site, ByVal html As String, ByVal category As String, ByVal ParamArray changes() As String) As String
        Return browser.PostBack(html, "btnProcess", {"txtMedCategory", "Chosen", "hdnMedCategoryDesc", "Chosen", "hdnMedCategoryCode", category}.Concat(changes).ToArray())
    End Function

    ' Lists the category k & "C" with one item, last bought from k & "S" at 12.5 with 2 free, and saves 10 of it.
    Private Shared Function SaveOne(ByVal browser As Site, ByVal k As String, Optional ByVal query As String = "") As String
        ' The item gets stock 10, outlet stock 5, and levels 20, 30 and 40.
        Site.AddItem(k, k & "A", k & "C", k & "G", 10, 5, 20, 30, 40)
        ' This is an order of 10 with 2 free at 12.5, fully received, which gives the item its
        ' last supplier and rate.
        Site.AddPurchase(k & "P", k & "A", k, k & "S", 10, 2, 12.5, 10, 2)
        ' ctl00 is the first repeater row, and 10 is typed as its order quantity.
        Return browser.PostBack(Process(browser, browser.SignIn(k, query), k & "C"), "cmdSave", "rptOrderItems$ctl00$txtOrderQty", "10")
    End Function

    Private Shared Function Disabled(ByVal html As String, ByVal id As String) As Boolean
        ' Finds the input tag by its id and looks for "disabled" anywhere in it.
        Return Regex.Match(html, "<input [^>]*id=""" & id & """[^>]*>").Value.Contains("disabled")
    End Function

    <Fact>
    Public Sub Page_LeadsToSignIn_ThenShowsTheStorePurchaseDays()
        Dim k = Site.NewKey(), _browser As New Site()
        ' Before sign-in the page leads to the sign-in form.
        Assert.Contains("name='UserCode'", _browser.GetPage("PurchaseOrderPreparation.aspx"))
        Site.Sql("INSERT INTO ph_storeparameter VALUES (@p0, 'H1', 7)", k)
        Assert.Contains("id=""SpnPurchaseDays"">7<", _browser.SignIn(k))
        ' Store k reads its parameter row of 7, and a store with no row shows 5.
        Assert.Contains("id=""SpnPurchaseDays"">5<", _browser.SignIn(k & "x"))
    End Sub

    <Fact>
    Public Sub Process_ListsTheCategoryItems_WithRequiredQuantityAndLastPurchase()
        Dim k = Site.NewKey(), _browser As New Site()
        Site.AddItem(k, k & "A", k & "C", k & "G", 10, 5, 20, 30, 40)
        Site.AddItem(k, k & "B", k & "C", k & "G", 50, 0, 20, 30, 40)
        ' This item is in another category, so Process must leave it out.
        Site.AddItem(k, k & "D", k & "E", k & "G", 0, 0, 20, 30, 40)
        Site.AddPurchase(k & "P", k & "A", k, k & "S", 10, 2, 12.5, 10, 2)
        Dim _html = Process(_browser, _browser.SignIn(k), k & "C", "cmbReordertype", "max", "cmbPorderCalc", "SO"), _fields = Site.Fields(_html)
        Assert.Equal({k & "A", k & "B"}, {_fields("rptOrderItems$ctl00$hidItemCode"), _fields("rptOrderItems$ctl01$hidItemCode")})
        Assert.False(_fields.ContainsKey("rptOrderItems$ctl02$hidItemCode"))
        ' With the max type, the expected 25 for the first item fits level 40 less stock 10 and
        ' outlet stock 5. Rate, free quantity and supplier come from the last purchase.
        Assert.Equal({"25", "12.50", "2.00", k & "S Pharma", k & "S"}, {"hidORNreOrder", "txtPurRate", "txtFreeQty", "txtSupplierName", "hidSupplierCode"}.Select(Function(n) _fields("rptOrderItems$ctl00$" & n)))
        ' The second item's stock of 50 already exceeds level 40, which yields 0.
        Assert.Equal("0", _fields("rptOrderItems$ctl01$hidORNreOrder"))
        ' A category with no items lists no rows.
        Assert.False(Site.Fields(Process(_browser, _html, k & "X")).ContainsKey("rptOrderItems$ctl00$hidItemCode"))
    End Sub

    <Fact>
    Public Sub Process_WithReorderLevel_ListsOnlyTheItemsBelowIt()
        Dim k = Site.NewKey(), _browser As New Site()
        Site.AddItem(k, k & "A", k & "C", k & "G", 3, 100, 5, 30, 40)
        Site.AddItem(k, k & "B", k & "C", k & "G", 8, 0, 5, 30, 40)
        ' With the reorder-level box checked, no category is needed, and the min type uses level
        ' 5.
        Dim _fields = Site.Fields(_browser.PostBack(_browser.SignIn(k), "btnProcess", "chkReorderLevel", "on", "cmbReordertype", "min", "cmbPorderCalc", "S"))
        ' The 2 fits minimum 5 less stock 3, with the outlet's 100 not counted under the "S"
        ' calculation.
        Assert.Equal({k & "A", "2"}, {_fields("rptOrderItems$ctl00$hidItemCode"), _fields("rptOrderItems$ctl00$hidORNreOrder")})
        ' The second item's stock of 8 is not below 5, so it is not listed.
        Assert.False(_fields.ContainsKey("rptOrderItems$ctl01$hidItemCode"))
    End Sub

    <Fact>
    Public Sub Process_WithoutAValidChoice_Warns()
        Dim _browser As New Site(), _html = _browser.SignIn(Site.NewKey())
        Assert.Contains("ShowError('Warning','Please select atleast one", _browser.PostBack(_html, "btnProcess"))
        ' Typed text that differs from the chosen description is refused as a category.
        Assert.Contains("ShowError('Warning','Select a valid Medicine Category", _browser.PostBack(_html, "btnProcess", "hdnMedCategoryCode", "C", "txtMedCategory", "typed"))
    End Sub

    <Fact>
    Public Sub Save_WritesTheIndentAndItsOrders()
        Dim k = Site.NewKey(), _browser As New Site()
        Dim _inNo = CInt(Site.Fields(SaveOne(_browser, k))("hdnSavedInNo"))
        ' Numeric columns come back as Decimal, hence 10D.
        Assert.Equal(10D, Site.Sql("SELECT d.ind_qty FROM ph_indentdet d JOIN ph_indent i ON i.inm_no = d.ind_inno WHERE i.inm_no = @p0 AND i.inm_store = @p1 AND d.ind_item = @p2", _inNo, k, k & "A"))
        ' Without a DirectPO query value, the save also writes an order row for the supplier of
        ' the last purchase.
        Assert.Equal(10D, Site.Sql("SELECT orn_manual FROM ph_order WHERE in_no = @p0 AND or_item = @p1 AND or_supplier = @p2", _inNo, k & "A", k & "S"))
    End Sub

    <Fact>
    Public Sub Save_WithoutDirectPO_WritesNoOrders()
        Dim k = Site.NewKey(), _browser As New Site()
        Dim _inNo = CInt(Site.Fields(SaveOne(_browser, k, "?DirectPO=N"))("hdnSavedInNo"))
        Assert.Equal("N", Site.Sql("SELECT inm_mark FROM ph_indent WHERE inm_no = @p0", _inNo))
        ' count(*) returns bigint, read as Long, and 0 shows the save wrote the indent without any
        ' order row.
        Assert.Equal(0L, Site.Sql("SELECT count(*) FROM ph_order WHERE in_no = @p0", _inNo))
    End Sub

    <Fact>
    Public Sub Save_RefusesIncompleteRows_AndWritesNothing()
        Dim k = Site.NewKey(), _browser As New Site()
        Site.AddItem(k, k & "A", k & "C", k & "G", 10, 5, 20, 30, 40)
        Dim _html = Process(_browser, _browser.SignIn(k), k & "C")
        ' The item has no purchase, so the row has no supplier and is refused.
        Assert.Contains("ShowError('Warning','Supplier cannot be blank')", _browser.PostBack(_html, "cmdSave", "rptOrderItems$ctl00$txtOrderQty", "10"))
        ' With no quantity typed, no row is valid.
        Assert.Contains("ShowError('Warning','No valid order quantity", _browser.PostBack(_html, "cmdSave"))
        ' Neither refused save left an indent for the store.
        Assert.Equal(0L, Site.Sql("SELECT count(*) FROM ph_indent WHERE inm_store = @p0", k))
    End Sub

    <Fact>
    Public Sub New_AfterSave_ClearsTheNumber_AndEnablesSave()
        Dim _browser As New Site(), _saved = SaveOne(_browser, Site.NewKey())
        ' After a save, Save stays disabled until New.
        Assert.True(Disabled(_saved, "cmdSave"))
        Dim _html = _browser.PostBack(_saved, "btnNew")
        Assert.Equal("", Site.Fields(_html)("hdnSavedInNo"))
        Assert.False(Disabled(_html, "cmdSave"))
    End Sub

    <Fact>
    Public Sub LoadAjax_ListsTheMatchingRowsOfEachType()
        Dim k = Site.NewKey(), _browser As New Site()
        _browser.SignIn(k)
        ' Each lookup row's name holds the key and a quote, so both the match and the escaping are
        ' checked.
        Site.Sql("INSERT INTO ph_supplier VALUES (@p0, @p0 || ' O''Neil')", k & "S")
        Site.Sql("INSERT INTO ph_medgroup VALUES (@p0, @p0 || ' O''Neil', 'grp')", k & "M")
        Site.Sql("INSERT INTO ph_medcategory VALUES (@p0, @p0 || ' O''Neil', 'cat')", k & "C")
        Site.Sql("INSERT INTO ph_generic VALUES (@p0, @p0 || ' O''Neil', 'gen')", k & "G")
        Site.AddItem(k, k & "A", k & "C", k & "G", 0, 0, 0, 0, 0)
        For Each _case In {({"Supplier", "InsertSupplier", k & "S"}), ({"MedGroup", "InsertMedGroup", k & "M"}), ({"MedCategory", "InsertMedCategory", k & "C"}), ({"GenComB", "InsertGenComb", k & "G"})}
            Dim _list = _browser.Method("LoadAjax", New With {.paramData = New With {.Type = _case(0), .sFilter = k, .CtrlId = "box"}})
            ' Each match is rendered as a call to the insert function named for the type, ending
            ' with its code and the control id.
            Assert.Contains(_case(1) & "('", _list)
            Assert.Contains("','" & _case(2) & "', 'box');", _list)
            Assert.Contains("<span style='color:red'>", _list)
            ' The quote from the names never appears unescaped in the list.
            Assert.DoesNotContain("o'neil", _list.ToLower())
        Next
        ' A filter matching nothing gives the no-data text.
        Assert.Contains("No Data Found", _browser.Method("LoadAjax", New With {.paramData = New With {.Type = "Supplier", .sFilter = k & "none", .CtrlId = "box"}}))
    End Sub

    <Fact>
    Public Sub PurchaseOrderBoxes_ShowReceivedAndPendingQuantities()
        Dim k = Site.NewKey(), _browser As New Site()
        Site.AddItem(k, k & "A", k & "C", k & "G", 0, 0, 0, 0, 0)
        ' The first order is 10 with 2 free, against 6 received with 1 free, so 4 and 1 are
        ' pending.
        Site.AddPurchase(k & "P1", k & "A", k, k & "S", 10, 2, 4.5, 6, 1)
        ' The second order is fully received, so only the unfiltered box lists it.
        Site.AddPurchase(k & "P2", k & "A", k, k & "S", 5, 0, 4.5, 5, 0)
        _browser.SignIn(k)
        Dim _last = _browser.Method("getLastThreePurchaseOrder", New With {.itcode = k & "A", .numberOfPOToBeListed = "3"})
        ' The columns are ordered, received and pending quantity, then ordered, received and
        ' pending free, then the rate.
        Assert.Contains("<td>" & k & "P1</td><td>" & k & "S Pharma</td><td>10</td><td>6</td><td>4</td><td>2</td><td>1</td><td>1</td><td>4.5</td>", _last)
        Assert.Contains("<td>" & k & "P2</td>", _last)
        Dim _pending = _browser.Method("getPoDetails", New With {.itcode = k & "A", .numberOfPOToBeListed = "3", ._pendingPO = "Y"})
        Assert.Contains("<td>" & k & "P1</td><td>" & k & "S Pharma</td><td>10</td><td>2</td><td>4.5</td>", _pending)
        ' 5 ordered is not above 5 received, so the pending box drops it.
        Assert.DoesNotContain(k & "P2", _pending)
        ' An item without orders gives an empty string, not an empty table.
        Assert.Equal("", _browser.Method("getLastThreePurchaseOrder", New With {.itcode = k & "B", .numberOfPOToBeListed = "3"}))
    End Sub

    <Fact>
    Public Sub PreviousOrders_ShowTheOrderSavedThroughThePage()
        Dim k = Site.NewKey(), _browser As New Site()
        Dim _inNo = Site.Fields(SaveOne(_browser, k))("hdnSavedInNo")
        Dim _orders = _browser.Method("getPreviousOrderQty", New With {.itcode = k & "A", .numberOfPOToBeListed = "3"})
        ' The saved indent shows up with its supplier, quantity 10, free 2 and rate 12.5 taken
        ' from the last purchase.
        Assert.Contains("<td>" & _inNo & "</td><td>" & k & "S Pharma</td><td>10</td><td>2</td><td>12.5</td>", _orders)
    End Sub

    <Fact>
    Public Sub SameGeneric_ListsTheOtherItemsOfTheGenericInTheList()
        Dim k = Site.NewKey(), _browser As New Site()
        Site.AddItem(k, k & "A", k & "C", k & "G", 0, 0, 0, 0, 0)
        Site.AddItem(k, k & "B", k & "C", k & "G", 0, 0, 0, 0, 0)
        Site.AddItem(k, k & "D", k & "C", k & "H", 0, 0, 0, 0, 0)
        Process(_browser, _browser.SignIn(k), k & "C")
        ' The first two items share generic G and the third has H, so only the second is listed,
        ' and the asked-for item is not listed itself.
        Dim _list = _browser.Method("getItemsInSameGenericInCurrentList", New With {.itcode = k & "A", .ItemName = k & "A tablet", .ReorderLevelType = "N"})
        Assert.Contains("<td>" & k & "B tablet</td>", _list)
        Assert.DoesNotContain(k & "D tablet", _list)
        Assert.DoesNotContain("<td>" & k & "A tablet</td>", _list)
    End Sub
End Class
