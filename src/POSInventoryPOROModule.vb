Imports MySql.Data.MySqlClient

Namespace POSInventoryPOROModule

    ''' <summary>
    ''' Per-type behaviour read from the documenttype row by GetDocumentTypePropertyData. The fields
    ''' keep their defaults when the type has no row.
    ''' </summary>
    Public Class DocumentTypeProperty_Data
        Public DocumentTypeID As Integer
        Public IsUseCompareForm As Boolean
        Public CanReceiveAmountUpToPercent As Decimal
        ''' <summary>
        ''' Kept as the raw integer from the database, not turned into a Boolean like
        ''' IsUseCompareForm.
        ''' </summary>
        Public CanEditDocDetailOnlyAmount As Integer
    End Class

    ''' <summary>
    ''' One document line as loaded by LoadDocumentDetail. Amount is counted in the large unit
    ''' UnitID, and UnitSmallAmount is the same quantity in the small unit UnitSmallID.
    ''' </summary>
    Public Class DocumentDetail_Data
        Public MaterialID As Integer
        Public MaterialCode As String = ""
        Public SupplierMaterialCode As String = ""
        Public MaterialName As String = ""
        Public UnitID As Integer
        Public UnitName As String = ""
        Public UnitSmallID As Integer
        ''' <summary>
        ''' Amount times the large unit's ratio, so 3 boxes of 12 pieces give 36. The stock query in
        ''' ClsWebInventory sums this figure.
        ''' </summary>
        Public UnitSmallAmount As Decimal
        Public Amount As Decimal
        Public PricePerUnit As Decimal
        Public DiscountAmount As Decimal
        Public DiscountPercent As Decimal
        ''' <summary>
        ''' Money discount for the whole line, derived by LineDiscount from the percent or the fixed
        ''' amount.
        ''' </summary>
        Public MaterialDiscount As Decimal
        Public MaterialVATType As Integer
        ''' <summary>
        ''' Stays at Date's default value when the material has no earlier order.
        ''' </summary>
        Public LastOrderDate As Date
        Public LastOrderDisplayAmount As Decimal
    End Class

    ''' <summary>
    ''' A document header with its lines. DocumentID and DocumentShopID together form the key that
    ''' every update and the cancel use.
    ''' </summary>
    Public Class Document_Data
        Public DocumentID As Integer
        Public DocumentShopID As Integer
        Public DocumentDate As Date
        Public DueDate As Date
        Public DocumentTypeProperty As New DocumentTypeProperty_Data
        ''' <summary>
        ''' Both are created up front, so a fresh Document_Data can go straight into
        ''' LoadDocumentDetail. The load replaces the property object, then clears and refills the
        ''' list.
        ''' </summary>
        Public DocDetailList As New List(Of DocumentDetail_Data)
    End Class

    Public Class DocumentCompareMaterial_Data
        ''' <summary>
        ''' The amount of the same material on the document this one refers to, or zero when that
        ''' document has no such line.
        ''' </summary>
        Public OriginalDisplayAmount As Decimal
    End Class

    ''' <summary>
    ''' CompareWithMaterialList runs parallel to MainDocument.DocDetailList: entry i belongs to line
    ''' i.
    ''' </summary>
    Public Class DocumentWithCompareMaterial_Data
        Public MainDocument As New Document_Data
        Public CompareWithMaterialList As New List(Of DocumentCompareMaterial_Data)
    End Class

    ''' <summary>
    ''' Loads, creates, edits and cancels documents and their lines over the connection given at
    ''' construction. Line edits change the in-memory Document_Data and then the matching docdetail
    ''' rows.
    ''' </summary>
    Public Class POSInventoryPOROModule

        ''' <summary>
        ''' Values of document.documentstatus. New documents are written as 1, and cancelling sets
        ''' 99. CancelDocument only cancels from 1.
        ''' </summary>
        Private Const StatusOpen As Integer = 1
        Private Const StatusCancelled As Integer = 99

        Private objDB As POSMySQL.POSControl.CDBUtil
        ''' <summary>
        ''' Used by every method but never opened or closed here, so the caller keeps it usable for
        ''' this object's lifetime.
        ''' </summary>
        Private objCnn As MySqlConnection
        Private staffID As Integer

        ''' <summary>
        ''' staffID is stamped on every document created from a template.
        ''' </summary>
        Public Sub New(ByVal db As POSMySQL.POSControl.CDBUtil, ByVal connection As MySqlConnection, ByVal staffID As Integer, ByVal inventoryID As Integer, ByVal langID As Integer)
            objDB = db
            objCnn = connection
            Me.staffID = staffID
        End Sub

        Public Function GetDocumentTypePropertyData(ByVal documentTypeID As Integer) As DocumentTypeProperty_Data
            Dim result As New DocumentTypeProperty_Data With {.DocumentTypeID = documentTypeID}
            ' SELECT * is read by column name. A NULL in isusecompareform,
            ' canreceiveamountuptopercent or caneditdocdetailonlyamount makes the conversion
            ' throw.
            Dim dt As DataTable = objDB.List("SELECT * FROM documenttype WHERE documenttypeid=@p0", objCnn, documentTypeID)
            ' An unknown type returns an object with only DocumentTypeID set: compare form off,
            ' percent 0 and flag 0.
            If dt.Rows.Count > 0 Then
                result.IsUseCompareForm = CInt(dt.Rows(0)("isusecompareform")) = 1
                result.CanReceiveAmountUpToPercent = CDec(dt.Rows(0)("canreceiveamountuptopercent"))
                result.CanEditDocDetailOnlyAmount = CInt(dt.Rows(0)("caneditdocdetailonlyamount"))
            End If
            Return result
        End Function

        Public Function LoadDocumentDetail(ByVal documentID As Integer, ByVal shopID As Integer, ByVal loadFromOldDocument As Boolean, ByVal oldDocumentID As Integer, ByVal oldShopID As Integer, ByVal docData As Document_Data, ByRef resultText As String) As Boolean
            ' Looks up the header by the composite key. A missing document returns False with a
            ' message and leaves docData untouched.
            Dim dtDoc As DataTable = objDB.List("SELECT * FROM document WHERE documentid=@p0 AND shopid=@p1", objCnn, documentID, shopID)
            If dtDoc.Rows.Count = 0 Then
                resultText = "Document " & documentID & " of shop " & shopID & " does not exist."
                Return False
            End If
            Dim header As DataRow = dtDoc.Rows(0)
            docData.DocumentID = documentID
            docData.DocumentShopID = shopID
            docData.DocumentDate = CDate(header("documentdate"))
            docData.DueDate = CDate(header("duedate"))
            docData.DocumentTypeProperty = GetDocumentTypePropertyData(CInt(header("documenttypeid")))
            ' Clearing first lets the same Document_Data be reloaded without keeping stale lines.
            docData.DocDetailList.Clear()

            ' The inner join drops lines whose material row is gone. The left join keeps lines
            ' whose large unit is gone and leaves UnitName empty. Ordering by docdetailid keeps
            ' list positions stable between loads, and IsLineOfMaterial checks against those
            ' positions.
            Dim dtDetail As DataTable = objDB.List("SELECT d.*, m.materialcode, m.materialname, m.suppliermaterialcode, m.unitsmallid, u.unitlargename " & _
                                                   "FROM docdetail d INNER JOIN materials m ON m.materialid=d.materialid " & _
                                                   "LEFT JOIN unitlarge u ON u.unitlargeid=d.unitlargeid " & _
                                                   "WHERE d.documentid=@p0 AND d.shopid=@p1 ORDER BY d.docdetailid", objCnn, documentID, shopID)
            For Each row As DataRow In dtDetail.Rows
                Dim line As New DocumentDetail_Data
                line.MaterialID = CInt(row("materialid"))
                line.MaterialCode = CStr(row("materialcode"))
                line.MaterialName = CStr(row("materialname"))
                line.SupplierMaterialCode = CStr(row("suppliermaterialcode"))
                ' The unit ID itself must not be NULL; only its name may be absent.
                line.UnitID = CInt(row("unitlargeid"))
                If Not IsDBNull(row("unitlargename")) Then line.UnitName = CStr(row("unitlargename"))
                line.UnitSmallID = CInt(row("unitsmallid"))
                line.UnitSmallAmount = CDec(row("unitsmallamount"))
                line.Amount = CDec(row("productamount"))
                line.PricePerUnit = CDec(row("priceperunit"))
                line.DiscountAmount = CDec(row("discountamount"))
                line.DiscountPercent = CDec(row("discountpercent"))
                ' Runs after price, amount and both discount fields are set, because LineDiscount
                ' reads them.
                line.MaterialDiscount = LineDiscount(line)
                line.MaterialVATType = CInt(row("vattype"))

                'The last order: the same material in the newest earlier document of this type and shop that is not cancelled.
                Dim dtLast As DataTable = objDB.List("SELECT h.documentdate, d.productamount FROM document h " & _
                                                     "INNER JOIN docdetail d ON d.documentid=h.documentid AND d.shopid=h.shopid " & _
                                                     "WHERE h.shopid=@p0 AND h.documenttypeid=@p1 AND h.documentstatus<>@p2 AND d.materialid=@p3 " & _
                                                     "AND (h.documentdate, h.documentid) < (@p4, @p5) " & _
                                                     "ORDER BY h.documentdate DESC, h.documentid DESC LIMIT 1", objCnn, _
                                                     shopID, header("documenttypeid"), StatusCancelled, line.MaterialID, docData.DocumentDate, documentID)
                ' The row comparison (date, id) < (date, id) orders by date, then ID. For two
                ' documents on the same day, ID 39 counts as earlier than ID 40, but ID 41 does
                ' not. Each line costs one such query.
                If dtLast.Rows.Count > 0 Then
                    line.LastOrderDate = CDate(dtLast.Rows(0)("documentdate"))
                    ' Stored as productamount, in whatever large unit that earlier line used, with
                    ' no conversion to this line's unit.
                    line.LastOrderDisplayAmount = CDec(dtLast.Rows(0)("productamount"))
                End If
                docData.DocDetailList.Add(line)
            Next
            Return True
        End Function

        Public Function CompareDocument_LoadDocumentDetail(ByVal documentID As Integer, ByVal shopID As Integer, ByVal loadFromOldDocument As Boolean, ByVal oldDocumentID As Integer, ByVal oldShopID As Integer, ByVal docData As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
            ' The main document is loaded first. On failure its message is passed on, and the
            ' compare list is left as it was.
            If Not LoadDocumentDetail(documentID, shopID, loadFromOldDocument, oldDocumentID, oldShopID, docData.MainDocument, resultText) Then Return False

            ' Reads the lines of the document referenced through this header's refdocumentid and
            ' refdocumentshopid. A header with no reference gives an empty table.
            Dim dtCompare As DataTable = objDB.List("SELECT d.materialid, d.productamount FROM document h " & _
                                                    "INNER JOIN docdetail d ON d.documentid=h.refdocumentid AND d.shopid=h.refdocumentshopid " & _
                                                    "WHERE h.documentid=@p0 AND h.shopid=@p1", objCnn, documentID, shopID)
            docData.CompareWithMaterialList.Clear()
            For Each line As DocumentDetail_Data In docData.MainDocument.DocDetailList
                Dim compare As New DocumentCompareMaterial_Data
                ' DataTable.Select filters in memory. If the referenced document has the material
                ' on several lines, only the first match counts. A material it lacks leaves 0.
                Dim rows() As DataRow = dtCompare.Select("materialid=" & line.MaterialID)
                If rows.Length > 0 Then compare.OriginalDisplayAmount = CDec(rows(0)("productamount"))
                ' One entry is added per main line even without a match, which keeps the index
                ' alignment with DocDetailList.
                docData.CompareWithMaterialList.Add(compare)
            Next
            Return True
        End Function

        Public Function NewRequestDocumentFromTemplate(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByVal toInventoryID As Integer, ByVal documentDate As Date, ByVal templateID As Integer, ByVal templateShopID As Integer, ByVal isCopyDocument As Boolean, ByVal oData As Document_Data, ByRef resultText As String) As Boolean
            ' Request documents never take the template's vendor or prices.
            Return NewDocumentFromTemplate(documentTypeID, inventoryID, documentDate, templateID, templateShopID, False, oData, resultText)
        End Function

        Public Function NewPODirectRODocumentFromTemplate(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal templateID As Integer, ByVal templateShopID As Integer, ByVal oData As Document_Data, ByRef resultText As String) As Boolean
            ' Documents made here take the template's vendor and its per-line prices.
            Return NewDocumentFromTemplate(documentTypeID, inventoryID, documentDate, templateID, templateShopID, True, oData, resultText)
        End Function

        'Creates an open document with one line for each material of the template; an order or receipt takes the template's vendor and prices.
        Private Function NewDocumentFromTemplate(ByVal documentTypeID As Integer, ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal templateID As Integer, ByVal templateShopID As Integer, ByVal withVendorAndPrice As Boolean, ByVal oData As Document_Data, ByRef resultText As String) As Boolean
            ' Only vendorid is needed from the header. A missing template stops before anything is
            ' written.
            Dim dtTemplate As DataTable = objDB.List("SELECT vendorid FROM documenttemplate WHERE templateid=@p0 AND templateshopid=@p1", objCnn, templateID, templateShopID)
            If dtTemplate.Rows.Count = 0 Then
                resultText = "Document template " & templateID & " does not exist."
                Return False
            End If
            ' A large unit with no unitlarge row counts as ratio 1. Lines come out sorted by
            ' material code.
            Dim dtDetail As DataTable = objDB.List("SELECT t.materialid, t.unitlargeid, t.amount, t.priceperunit, m.materialvattype, IFNULL(u.unitlargeratio, 1) AS unitlargeratio " & _
                                                   "FROM documenttemplatedetail t INNER JOIN materials m ON m.materialid=t.materialid " & _
                                                   "LEFT JOIN unitlarge u ON u.unitlargeid=t.unitlargeid WHERE t.templateid=@p0 AND t.templateshopid=@p1 ORDER BY m.materialcode", objCnn, templateID, templateShopID)
            ' An empty template is rejected before the header insert, so no document without lines
            ' is created here.
            If dtDetail.Rows.Count = 0 Then
                resultText = "Document template " & templateID & " has no material."
                Return False
            End If

            Dim vendorID As Integer = 0
            If withVendorAndPrice Then vendorID = CInt(dtTemplate.Rows(0)("vendorid"))
            ' The next ID is one past the shop's highest: 1 when the shop has no documents, 8 when
            ' its highest is 7. IDs are numbered per shop, matching the (documentid, shopid) pair
            ' used everywhere.
            Dim newDocumentID As Integer = CInt(objDB.List("SELECT IFNULL(MAX(documentid), 0) + 1 AS newid FROM document WHERE shopid=@p0", objCnn, inventoryID).Rows(0)("newid"))
            ' The document date is also written as the due date (@p3 twice), and the vendor is 0
            ' when prices are not copied.
            objDB.sqlExecute("INSERT INTO document (documentid, shopid, documenttypeid, documentdate, duedate, documentstatus, vendorid, staffid) " & _
                             "VALUES (@p0, @p1, @p2, @p3, @p3, @p4, @p5, @p6)", objCnn, _
                             newDocumentID, inventoryID, documentTypeID, documentDate, StatusOpen, vendorID, staffID)
            For Each row As DataRow In dtDetail.Rows
                Dim price As Decimal = 0
                If withVendorAndPrice Then price = CDec(row("priceperunit"))
                ' unitsmallamount is computed at insert, so 2 boxes at ratio 12 store 24. Each
                ' line is its own statement, so a failure partway leaves the header and earlier
                ' lines written.
                objDB.sqlExecute("INSERT INTO docdetail (documentid, shopid, materialid, unitlargeid, productamount, unitsmallamount, priceperunit, vattype) " & _
                                 "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", objCnn, _
                                 newDocumentID, inventoryID, row("materialid"), row("unitlargeid"), row("amount"), _
                                 CDec(row("amount")) * CDec(row("unitlargeratio")), price, row("materialvattype"))
            Next
            ' Reads the new document back, so oData holds the lines as stored, with type
            ' properties and last-order figures filled in.
            Return LoadDocumentDetail(newDocumentID, inventoryID, False, 0, 0, oData, resultText)
        End Function

        Private Function UnitRatio(ByVal unitLargeID As Integer) As Decimal
            ' An unknown unit ID counts as ratio 1, so the small amount equals the amount.
            Dim dt As DataTable = objDB.List("SELECT unitlargeratio FROM unitlarge WHERE unitlargeid=@p0", objCnn, unitLargeID)
            If dt.Rows.Count = 0 Then Return 1
            Return CDec(dt.Rows(0)("unitlargeratio"))
        End Function

        Private Shared Function LineDiscount(ByVal line As DocumentDetail_Data) As Decimal
            ' A non-zero percent wins over the fixed amount: price 50, amount 4 and 10% give 20.
            ' With percent 0, DiscountAmount is returned unchanged.
            If line.DiscountPercent <> 0 Then Return line.PricePerUnit * line.Amount * line.DiscountPercent / 100
            Return line.DiscountAmount
        End Function

        'The line at index must hold the material: the page posts none for hidden lines.
        Private Shared Function IsLineOfMaterial(ByVal oData As Document_Data, ByVal index As Integer, ByVal materialID As Integer, ByRef resultText As String) As Boolean
            ' OrElse checks the range before reading the list, so index 2 on a two-line document
            ' fails without throwing. Both the position and the material ID must match.
            If index < 0 OrElse index >= oData.DocDetailList.Count OrElse oData.DocDetailList(index).MaterialID <> materialID Then
                resultText = "Line " & index & " of the document is not material " & materialID & "."
                Return False
            End If
            Return True
        End Function

        Private Sub SetLineAmount(ByVal line As DocumentDetail_Data, ByVal amount As Decimal, ByVal unitID As Integer)
            line.Amount = amount
            line.UnitID = unitID
            ' Recomputes the small amount from the new unit's ratio, which costs one query per
            ' call.
            line.UnitSmallAmount = amount * UnitRatio(unitID)
        End Sub

        Public Function UpdateDocDetailForTransferRequest(ByVal oData As Document_Data, ByVal index As Integer, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, _
                                                          ByVal remark As String, ByVal price As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer, _
                                                          ByVal vatAmount As Decimal, ByVal netPrice As Decimal, ByVal totalPrice As Decimal, _
                                                          ByVal ext1 As String, ByVal ext2 As String, ByVal ext3 As String, ByVal ext4 As String, ByVal ext5 As String, ByRef resultText As String) As Boolean
            ' The in-memory line changes before the UPDATE, so if the statement throws, oData and
            ' the database differ.
            If Not IsLineOfMaterial(oData, index, materialID, resultText) Then Return False
            Dim line As DocumentDetail_Data = oData.DocDetailList(index)
            SetLineAmount(line, amount, unitID)
            ' Rows are matched by material, not by line, so every line of that material in the
            ' document gets the new amount.
            objDB.sqlExecute("UPDATE docdetail SET productamount=@p0, unitlargeid=@p1, unitsmallamount=@p2, ext1=@p3 " & _
                             "WHERE documentid=@p4 AND shopid=@p5 AND materialid=@p6", objCnn, _
                             line.Amount, line.UnitID, line.UnitSmallAmount, ext1, oData.DocumentID, oData.DocumentShopID, materialID)
            Return True
        End Function

        Public Function UpdateDocDetailForRODocument(ByVal oData As Document_Data, ByVal index As Integer, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, _
                                                     ByVal price As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer, ByRef resultText As String) As Boolean
            If Not IsLineOfMaterial(oData, index, materialID, resultText) Then Return False
            Dim line As DocumentDetail_Data = oData.DocDetailList(index)
            ' Same check and amount update as the transfer case. Price and discounts are then set
            ' before LineDiscount, so MaterialDiscount reflects the new values.
            SetLineAmount(line, amount, unitID)
            line.PricePerUnit = price
            line.DiscountAmount = discountAmount
            line.DiscountPercent = discountPercent
            line.MaterialDiscount = LineDiscount(line)
            line.MaterialVATType = vatType
            ' MaterialDiscount is not written; LoadDocumentDetail derives it again on each load.
            objDB.sqlExecute("UPDATE docdetail SET productamount=@p0, unitlargeid=@p1, unitsmallamount=@p2, priceperunit=@p3, " & _
                             "discountamount=@p4, discountpercent=@p5, vattype=@p6 WHERE documentid=@p7 AND shopid=@p8 AND materialid=@p9", objCnn, _
                             line.Amount, line.UnitID, line.UnitSmallAmount, price, discountAmount, discountPercent, vatType, _
                             oData.DocumentID, oData.DocumentShopID, materialID)
            Return True
        End Function

        Public Function CancelDocument(ByVal oData As Document_Data, ByRef resultText As String) As Boolean
            ' The status is read fresh from the database rather than from oData, so a change made
            ' elsewhere is seen. A missing document makes Rows(0) throw.
            Dim status As Integer = CInt(objDB.List("SELECT documentstatus FROM document WHERE documentid=@p0 AND shopid=@p1", objCnn, _
                                                    oData.DocumentID, oData.DocumentShopID).Rows(0)("documentstatus"))
            If status = StatusCancelled Then
                resultText = "The document is already cancelled."
                Return False
            ElseIf status <> StatusOpen Then
                resultText = "The document is no longer open and cannot be cancelled."
                Return False
            End If
            ' Once at 99, the document drops out of the stock query and the last-order lookup,
            ' which both skip that status.
            objDB.sqlExecute("UPDATE document SET documentstatus=@p0 WHERE documentid=@p1 AND shopid=@p2", objCnn, StatusCancelled, oData.DocumentID, oData.DocumentShopID)
            Return True
        End Function

        Public Function SavePODocumentDataIntoDB(ByVal oData As Document_Data, ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal termOfPayment As Integer, ByVal creditDay As Integer, ByVal dueDate As Date, _
                                                 ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByVal remark As String, ByVal invoiceRef As String, ByVal ext1 As String) As Boolean
            ' All header fields go out in one statement. Only the document date and due date are
            ' copied back to oData, as Document_Data has no place for the others.
            objDB.sqlExecute("UPDATE document SET documentdate=@p0, termofpayment=@p1, creditday=@p2, duedate=@p3, vendorid=@p4, vendorgroupid=@p5, vendorshopid=@p6 " & _
                             "WHERE documentid=@p7 AND shopid=@p8", objCnn, _
                             documentDate, termOfPayment, creditDay, dueDate, vendorID, vendorGroupID, vendorShopID, oData.DocumentID, oData.DocumentShopID)
            oData.DocumentDate = documentDate
            oData.DueDate = dueDate
            Return True
        End Function

        Public Function SaveDirectRODocumentDataIntoDB(ByVal oData As Document_Data, ByVal inventoryID As Integer, ByVal documentDate As Date, _
                                                       ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByVal remark As String, ByVal invoiceRef As String, ByVal ext1 As String) As Boolean
            ' Unlike the other save, the due date, term of payment and credit days stay as stored.
            objDB.sqlExecute("UPDATE document SET documentdate=@p0, vendorid=@p1, vendorgroupid=@p2, vendorshopid=@p3 WHERE documentid=@p4 AND shopid=@p5", objCnn, _
                             documentDate, vendorID, vendorGroupID, vendorShopID, oData.DocumentID, oData.DocumentShopID)
            oData.DocumentDate = documentDate
            Return True
        End Function

        Public Function Material_ConvertSmallAmountToLargeAmount(ByVal amount As Decimal, ByVal unitSmallID As Integer, ByVal unitLargeID As Integer) As Decimal
            ' The ratio counts only when the large unit belongs to the given small unit; otherwise
            ' the amount comes back unchanged. 36 pieces at ratio 12 give 3. A stored ratio of 0
            ' makes the Decimal division throw.
            Dim dt As DataTable = objDB.List("SELECT unitlargeratio FROM unitlarge WHERE unitlargeid=@p0 AND unitsmallid=@p1", objCnn, unitLargeID, unitSmallID)
            If dt.Rows.Count = 0 Then Return amount
            Return amount / CDec(dt.Rows(0)("unitlargeratio"))
        End Function

    End Class

End Namespace
