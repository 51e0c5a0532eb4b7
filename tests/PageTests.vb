Imports Xunit

'The page's jobs, through the running host. One class: the tests share the head office's row and run one after another.
Public Class PageTests
    Inherits PageClient

    ''' <summary>
    ''' Status value a cancelled document carries; the cancel test reads it back from
    ''' documentstatus, and documents given it are left out of the last order and the stock totals.
    ''' </summary>
    Private Const Cancelled As Integer = 99

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this setup runs before every test.
    ''' </summary>
    Public Sub New()
        ' Both databases get the same document types, because request documents of type 17 are
        ' read and written in the head office database.
        For Each database As String In {LocalDB, HeadOfficeDB}
            ' REPLACE keeps the rows the same however many times the constructor runs. Type 2
            ' allows receipts up to 10 percent over their order, type 17 has requestonlinemode 1,
            ' and the movementinstock column gives 1, -1 or 0 for how each type moves stock.
            Execute(database, "REPLACE INTO documenttype (documenttypeid, documenttypename, movementinstock, isusecompareform, canreceiveamountuptopercent, requestonlinemode) VALUES " & _
                              "(1, 'Purchase order', 0, 0, 0, 0), (2, 'Receipt against an order', 1, 1, 10, 0), (3, 'Transfer out', -1, 0, 0, 0), " & _
                              "(17, 'Transfer request', 0, 0, 0, 1), (39, 'Direct receipt', 1, 0, 0, 0)")
        Next
        ' The shop_data row for shop 1 points at this machine with the head office database name
        ' as @p0; the unreachable-head-office test overwrites its ipaddress and later deletes the
        ' row.
        Execute(LocalDB, "REPLACE INTO documenttemplatesetting VALUES (1, 1); REPLACE INTO programpropertyvalue VALUES (3, 1, 23, 0, 1), (3, 1, 24, 0, 1); " & _
                         "REPLACE INTO shop_data VALUES (1, 'Head office', '127.0.0.1', @p0)", HeadOfficeDB)
    End Sub

    ''' <summary>
    ''' The order for the shop's latest document shows each line's last order. Document 1, dated 5
    ''' January with amount 3, is expected in that column; document 2 is later but cancelled, so it
    ''' is skipped.
    ''' </summary>
    <Fact>
    Public Sub ShowsLinesWithLastOrderInEnglishAndThai()
        Dim shop As Integer = NewID(), material As Integer = AddMaterial(LocalDB, 12)
        AddDocument(LocalDB, 1, shop, 1, #1/5/2026#, 2, material, 3)
        AddDocument(LocalDB, 2, shop, 1, #1/10/2026#, Cancelled, material, 9)
        AddDocument(LocalDB, 3, shop, 1, #2/1/2026#, 1, material, 4)
        ' LangID only changes the text of the headers: 2 gives English and 1 gives Thai.
        Dim query As String = "Action=2&DocumentID=3&DocumentShopID=" & shop & "&documentTypeID=1&InvenID=" & shop

        Dim english As String = Html(GetPage(query & "&LangID=2"))
        Assert.Contains(">Material Code</th>", english)
        Assert.Contains("<td>Material " & material & "</td><td style=""text-align:center;"">05-01-2026</td><td style=""text-align:center;"">3.00</td>", english)
        Assert.Contains("<td>S" & material & "</td>", english)
        ' The editable amount box holds this document's own amount, 4, printed with two decimals.
        Assert.Contains("id=""txt_1_0"" value=""4.00""", english)
        Assert.Contains(">Price/Unit</th>", english)
        Assert.Contains(">รหัสวัตถุดิบ</th>", Html(GetPage(query & "&LangID=1")))
    End Sub

    ''' <summary>
    ''' Action=5 builds a new document from a template and redirects to it; a template without lines
    ''' is refused with an alert.
    ''' </summary>
    <Fact>
    Public Sub CreatesRequestFromTemplateAndRedirectsToIt()
        Dim first As Integer = AddMaterial(LocalDB, 1), second As Integer = AddMaterial(LocalDB, 1)
        Dim template As Integer = NewID(), emptyTemplate As Integer = NewID()
        ' The arguments after the template id are the vendor, then one material, amount and price
        ' for each line.
        AddTemplate(LocalDB, template, 0, first, 2, 0, second, 5, 0)
        AddTemplate(LocalDB, emptyTemplate, 0)
        Dim query As String = "Action=5&documentTypeID=17&InvenID=1&documentShopID=1&RequestDocumentTypeID=17&TranferDocumentTypeID=25&documentID="

        Dim response As Net.Http.HttpResponseMessage = GetPage(query & template)
        Dim location As String = response.Headers.Location.ToString()
        Assert.Contains("RequestDocumentTypeID=17&TranferDocumentTypeID=25", location)
        ' The page picks the new document id, so the test reads it back out of the redirect before
        ' checking the amounts that were copied from the template.
        Dim documentID As Integer = CInt(Text.RegularExpressions.Regex.Match(location, "Action=2&DocumentID=(\d+)&DocumentShopID=1&").Groups(1).Value)
        Assert.Equal(2D, Amount(LocalDB, documentID, 1, first))
        Assert.Equal(5D, Amount(LocalDB, documentID, 1, second))

        Dim refused As String = Html(GetPage(query & emptyTemplate))
        Assert.Contains("alert('Document template " & emptyTemplate & " has no material.')", refused)
    End Sub

    <Fact>
    Public Sub CreatesOrderWithTemplateVendorAndPrices()
        Dim shop As Integer = NewID(), material As Integer = AddMaterial(LocalDB, 1), vendor As Integer = NewID(), template As Integer = NewID()
        Execute(LocalDB, "INSERT INTO vendors (vendorid) VALUES (@p0)", vendor)
        AddTemplate(LocalDB, template, vendor, material, 3, 15.5D)

        Dim response As Net.Http.HttpResponseMessage = GetPage("Action=5&documentTypeID=1&documentShopID=1&InvenID=" & shop & "&documentID=" & template)
        ' DocumentID=1 is expected because the shop is new and has no documents yet.
        Assert.Contains("Action=2&DocumentID=1&DocumentShopID=" & shop & "&", response.Headers.Location.ToString())
        Assert.Equal(vendor, Value(LocalDB, "SELECT vendorid FROM document WHERE documentid=1 AND shopid=@p0", shop))
        Assert.Equal(15.5D, CDec(Value(LocalDB, "SELECT priceperunit FROM docdetail WHERE documentid=1 AND shopid=@p0", shop)))
    End Sub

    <Fact>
    Public Sub SavesOrderLinesAndTemplateVendor()
        Dim shop As Integer = NewID(), first As Integer = AddMaterial(LocalDB, 1), second As Integer = AddMaterial(LocalDB, 1)
        Dim vendor As Integer = NewID(), template As Integer = NewID()
        ' The vendor's last two values come back on the document as creditday 30 and termofpayment
        ' 2, which is why the assertion below lists them in the reverse order.
        Execute(LocalDB, "INSERT INTO vendors VALUES (@p0, 4, 1, 'Vendor', 30, 2)", vendor)
        AddTemplate(LocalDB, template, vendor, first, 1, 1)
        AddDocument(LocalDB, 1, shop, 1, Today, 1, first, 1, second, 1)

        ' Fields are named with the row index; hdfTotalrecord tells the page how many rows to
        ' read. ddlDisc 2 stores txt_disc as a percent, and ddlDisc 1 stores it as an amount.
        Dim fields As New Dictionary(Of String, String) From {
            {"hdfTotalrecord", "2"}, {"hdf_m1_0", first}, {"hdf_u1_0", first}, {"txt_1_0", "7"}, {"hdf_mtn1_0", "1"}, {"hdf_mtm1_0", "1"},
            {"txt_p_0", "20"}, {"txt_disc_0", "10"}, {"ddlDisc_0", "2"}, {"ddlVAT_0", "2"},
            {"hdf_m1_1", second}, {"hdf_u1_1", second}, {"txt_1_1", "0"}, {"hdf_mtn1_1", "1"}, {"hdf_mtm1_1", "1"},
            {"txt_p_1", "3"}, {"txt_disc_1", "1.5"}, {"ddlDisc_1", "1"}, {"ddlVAT_1", "0"}}
        Post(PageUrl("Action=99&DocumentID=1&DocumentShopID=" & shop & "&documentTypeID=1&TemplateID=" & template & "&TemplateShopID=1&InvenID=" & shop), fields)

        ' Multiplying by 1e0 turns the decimal columns into doubles, so CONCAT_WS prints 7 rather
        ' than 7 followed by zero decimals.
        Dim lines As DataTable = Execute(LocalDB, "SELECT CONCAT_WS(' ', productamount * 1e0, priceperunit * 1e0, discountamount * 1e0, discountpercent * 1e0, vattype) " & _
                                                  "FROM docdetail WHERE documentid=1 AND shopid=@p0 ORDER BY docdetailid", shop)
        ' Row 0: amount 7, price 20, discount amount 0, discount percent 10 and VAT type 2. Row 1
        ' keeps its zero amount because chkRemoveZeroAmount was not sent.
        Assert.Equal("7 20 0 10 2", lines.Rows(0)(0))
        Assert.Equal("0 3 1.5 0 0", lines.Rows(1)(0))
        Assert.Equal({vendor, 4, 1, 2, 30}, Execute(LocalDB, "SELECT vendorid, vendorgroupid, vendorshopid, termofpayment, creditday FROM document " & _
                                                             "WHERE documentid=1 AND shopid=@p0", shop).Rows(0).ItemArray)

        'The button, with a cleared price, for a vendor that has no credit day or term.
        Execute(LocalDB, "UPDATE vendors SET vendorcreditday=NULL, vendortermofpayment=NULL WHERE vendorid=@p0; UPDATE document SET vendorid=0 WHERE shopid=@p1", vendor, shop)
        ' Saving with btnDoload sets the vendor back from the template even though the document's
        ' vendorid was set to 0. The cleared price is stored as 0, and the NULL credit day and
        ' term are stored as 0.
        Dim saved As String = Html(PostBack("Action=2&DocumentID=1&DocumentShopID=" & shop & "&documentTypeID=1&TemplateID=" & template & "&TemplateShopID=1&InvenID=" & shop,
                                            "btnDoload", "txt_1_0", "8", "txt_p_0", ""))
        ' After a successful save the page answers with a script that works through
        ' window.parent.opener.
        Assert.Contains("window.parent.opener", saved)
        Assert.Equal("8 0", Value(LocalDB, "SELECT CONCAT_WS(' ', productamount * 1e0, priceperunit * 1e0) FROM docdetail WHERE documentid=1 AND shopid=@p0 AND materialid=@p1", shop, first))
        Assert.Equal({vendor, 0, 0}, Execute(LocalDB, "SELECT vendorid, termofpayment, creditday FROM document WHERE documentid=1 AND shopid=@p0", shop).Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub SaveButtonRemovesLinesWithAmountZeroWhenTicked()
        Dim shop As Integer = NewID(), first As Integer = AddMaterial(LocalDB, 1), second As Integer = AddMaterial(LocalDB, 1)
        AddDocument(LocalDB, 1, shop, 39, Today, 1, first, 1, second, 1)

        ' With chkRemoveZeroAmount ticked, the line whose amount is 0 is deleted and the other
        ' line keeps its new amount of 6.
        PostBack("Action=2&DocumentID=1&DocumentShopID=" & shop & "&documentTypeID=39&InvenID=" & shop, "btnDoload",
                 "txt_1_0", "0", "txt_1_1", "6", "chkRemoveZeroAmount", "on")
        Assert.Null(Value(LocalDB, "SELECT docdetailid FROM docdetail WHERE documentid=1 AND shopid=@p0 AND materialid=@p1", shop, first))
        Assert.Equal(6D, Amount(LocalDB, 1, shop, second))
    End Sub

    <Fact>
    Public Sub ReceiptOverTheAllowedPercentOfItsOrderIsRefused()
        Dim shop As Integer = NewID(), material As Integer = AddMaterial(LocalDB, 1)
        ' Order 1 has amount 10. Receipt 2 is tied to it below through refdocumentid, and type 2
        ' allows 10 percent more, so the limit shown in hdf_RecvUpTo_0 is 10 × 1.1 = 11.00.
        AddDocument(LocalDB, 1, shop, 1, Today, 2, material, 10)
        AddDocument(LocalDB, 2, shop, 2, Today, 1, material, 10)
        Execute(LocalDB, "UPDATE document SET refdocumentid=1, refdocumentshopid=@p0 WHERE documentid=2 AND shopid=@p0", shop)
        Dim query As String = "Action=2&DocumentID=2&DocumentShopID=" & shop & "&documentTypeID=2&InvenID=" & shop

        Dim page As String = Html(GetPage(query))
        Assert.Contains(">Purchase Amount</th>", page)
        Assert.Contains("id=""hdf_RecvUpTo_0"" value=""11.00""", page)
        ' An amount of 12 is over the limit: the page calls its alert and the stored amount stays
        ' at 10. An amount of 11 is exactly the limit and is saved.
        Dim refused As String = Html(PostBack(query, "btnDoload", "txt_1_0", "12"))
        Assert.Contains("AlertForRecvAmountUpTo('txt_1_0');", refused)
        Assert.Equal(10D, Amount(LocalDB, 2, shop, material))
        PostBack(query, "btnDoload", "txt_1_0", "11")
        Assert.Equal(11D, Amount(LocalDB, 2, shop, material))
    End Sub

    <Fact>
    Public Sub CancelButtonCancelsOpenDocumentOnly()
        Dim shop As Integer = NewID(), material As Integer = AddMaterial(LocalDB, 1)
        AddDocument(LocalDB, 1, shop, 39, Today, 1, material, 1)
        Dim query As String = "Action=2&DocumentID=1&DocumentShopID=" & shop & "&documentTypeID=39&InvenID=" & shop

        ' The first cancel redirects to the template search and sets the status to Cancelled. A
        ' second cancel only shows a message and still renders the lines.
        Assert.StartsWith("/SearchDocumentTemplate.aspx?", PostBack(query, "btnCancel").Headers.Location.ToString())
        Assert.Equal(Cancelled, Value(LocalDB, "SELECT documentstatus FROM document WHERE documentid=1 AND shopid=@p0", shop))
        Dim again As String = Html(PostBack(query, "btnCancel"))
        Assert.Contains("The document is already cancelled.", again)
        Assert.Contains("<td>Material " & material & "</td>", again)
    End Sub

    <Fact>
    Public Sub ShowsCurrentStockInTheLineUnit()
        Dim shop As Integer = NewID(), material As Integer = AddMaterial(LocalDB, 12)
        ' Stock balance 24 for this month. With 12 per box, 24 / 12 = 2, plus 1 from the direct
        ' receipt, minus 0.5 from the transfer out, gives 2.50 Box. The cancelled receipt is left
        ' out, and the purchase order adds nothing because its type moves no stock.
        Execute(LocalDB, "INSERT INTO stockbalance VALUES (@p0, @p1, @p2, @p3, 24)", shop, material, Today.Year, Today.Month)
        AddDocument(LocalDB, 1, shop, 39, Today, 1, material, 1)
        AddDocument(LocalDB, 2, shop, 3, Today, 1, material, 0.5D)
        AddDocument(LocalDB, 3, shop, 39, Today, Cancelled, material, 5)
        AddDocument(LocalDB, 4, shop, 1, Today, 1, material, 2)

        Dim page As String = Html(GetPage("Action=2&DisplayCurrentStock=1&DocumentID=4&DocumentShopID=" & shop & "&documentTypeID=1&InvenID=" & shop))
        Assert.Contains("<span style=""color:blue;"">2.50 Box</span>", page)
    End Sub

    <Fact>
    Public Sub BranchRequestIsCreatedAndSavedInHeadOffice()
        ' With requestonlinemode on, a branch request is created and saved only in the head office
        ' database, and no document for the branch appears locally.
        Dim branch As Integer = NewID(), material As Integer = AddMaterial(HeadOfficeDB, 1), template As Integer = NewID()
        AddTemplate(HeadOfficeDB, template, 0, material, 2, 0)

        Dim location As String = GetPage("Action=5&documentTypeID=17&documentShopID=1&InvenID=" & branch & "&documentID=" & template).Headers.Location.ToString()
        Assert.Equal(2D, Amount(HeadOfficeDB, 1, branch, material))
        Assert.Contains("<td>Material " & material & "</td>", Html(GetPage(location.Substring(location.IndexOf("?"c) + 1))))
        Post(PageUrl("Action=99&DocumentID=1&DocumentShopID=" & branch & "&documentTypeID=17&InvenID=" & branch),
             New Dictionary(Of String, String) From {{"hdfTotalrecord", "1"}, {"hdf_m1_0", material}, {"hdf_u1_0", material}, {"txt_1_0", "4"}})
        Assert.Equal(4D, Amount(HeadOfficeDB, 1, branch, material))
        Assert.Equal(0L, Value(LocalDB, "SELECT COUNT(*) FROM document WHERE shopid=@p0", branch))

        ' Counts the server sessions using the head office database. Ten page loads must not raise
        ' the count above what it was before them.
        Dim headOfficeConnections As String = "SELECT COUNT(*) FROM information_schema.processlist WHERE db=@p0"
        Dim before As Long = CLng(Value(LocalDB, headOfficeConnections, HeadOfficeDB))
        For i As Integer = 1 To 10
            GetPage("Action=2&DocumentID=1&DocumentShopID=" & branch & "&documentTypeID=17&InvenID=" & branch)
        Next
        Assert.True(CLng(Value(LocalDB, headOfficeConnections, HeadOfficeDB)) <= before, "The page leaves connections to the head office open.")
    End Sub

    <Fact>
    Public Sub UnreachableHeadOfficeHidesThePageUnlessWebConfigNamesIt()
        Dim branch As Integer = NewID(), material As Integer = AddMaterial(HeadOfficeDB, 1)
        AddDocument(HeadOfficeDB, 1, branch, 17, Today, 1, material, 1)
        Dim query As String = "Action=2&DocumentID=1&DocumentShopID=" & branch & "&documentTypeID=17&InvenID=" & branch
        ' An invalid host makes the head office unreachable. While online mode is on, the page
        ' renders no form and closes its window.
        Execute(LocalDB, "UPDATE shop_data SET ipaddress='nohost.invalid' WHERE shopid=1")
        Dim hidden As String = Html(GetPage(query))
        Assert.DoesNotContain("id=""condition""", hidden)
        Assert.Contains("window.close();", hidden)
        ' With online mode off, the page shows the line again.
        Execute(LocalDB, "UPDATE documenttype SET requestonlinemode=0 WHERE documenttypeid=17")
        Assert.Contains("<td>Material " & material & "</td>", Html(GetPage(query)))
        ' With online mode back on and the shop 1 row removed, the page puts a message in
        ' msgResponse.
        Execute(LocalDB, "UPDATE documenttype SET requestonlinemode=1 WHERE documenttypeid=17; DELETE FROM shop_data WHERE shopid=1")
        Assert.Matches("<span id=""msgResponse"">[^<]+</span>", Html(GetPage(query)))
    End Sub

    <Fact>
    Public Sub ForecastShowsStockAndSuggestedOrderEveryTime()
        Dim shop As Integer = NewID(), material As Integer = AddMaterial(LocalDB, 12)
        ' Emptying the estimate settings makes the page show its Thai not-configured message
        ' first.
        Execute(LocalDB, "INSERT INTO stockbalance VALUES (@p0, @p1, @p2, @p3, 30); DELETE FROM Zenvovex_EstimatePurchaseByUnitSetting", _
                shop, material, Today.Year, Today.Month)
        AddDocument(LocalDB, 1, shop, 1, Today, 1, material, 1)
        Dim query As String = "Action=2&requestFormID=PurchaseDocument_New&DocumentID=1&DocumentShopID=" & shop & "&documentTypeID=1&InvenID=" & shop

        Assert.Contains("ระบบยังไม่ได้กูกกำหนดค่าประมาณการ", Html(GetPage(query)))
        ' The estimate is 100 against a stock of 30, so the suggestion is 70. In boxes of 12, 70 /
        ' 12 is about 5.83, and the expected amount box shows 6.00.
        Execute(LocalDB, "INSERT INTO Zenvovex_EstimatePurchaseByUnitSetting VALUES (@p0, @p0, 100, @p0, 'Box', 12)", material)
        ' Twenty loads check that the figures stay the same on every request. The check after the
        ' loop expects no tables named tmp-something to be left over.
        For i As Integer = 1 To 20
            Dim page As String = Html(GetPage(query))
            Assert.Contains("<td style=""text-align:right;"">30.00</td><td style=""text-align:right;"">100.00</td><td style=""text-align:right;"">70.00</td>", page)
            Assert.Contains("id=""txt_1_0"" value=""6.00""", page)
        Next
        Assert.Equal(0, Execute(LocalDB, "SHOW TABLES LIKE 'tmp%'").Rows.Count)
    End Sub

    <Fact>
    Public Sub UpdatesOneLineFromItsID()
        Dim documentID As Integer = NewID(), material As Integer = AddMaterial(LocalDB, 1)
        AddDocument(LocalDB, documentID, 1, 17, Today, 1, material, 1)
        ' Action=1 updates one line. The id's last two underscore-separated parts carry the
        ' material, and the line amount becomes Qty.
        Dim query As String = "Action=1&documentTypeID=17&InvenID=1&DocumentShopID=1&DocumentID=" & documentID & "&id=x_0_" & material & "_" & material

        GetPage(query & "&Qty=5")
        Assert.Equal(5D, Amount(LocalDB, documentID, 1, material))
        ' A Qty that is not a number stores 0.
        GetPage(query & "&Qty=abc")
        Assert.Equal(0D, Amount(LocalDB, documentID, 1, material))
    End Sub

End Class
