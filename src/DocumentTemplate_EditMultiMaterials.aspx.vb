Imports System.Data
Imports System.Data.SqlClient
Imports pRoMiSeProgramProperty
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports System.Globalization.CultureInfo
Imports System.Globalization
Imports POSMySQL.POSControl.UtilityFunction
Imports pRoMiSeLanguage
Imports POSInventoryPOROModule
Imports System.Configuration
Imports MySql.Data.MySqlClient
Imports System.Web


Partial Class Inventory_DocumentTemplate_EditMultiMaterials

    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Database helper for the local database. Most queries on this page go through it, even when
    ''' the connection passed in is the HQ one.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Opened at the start of Page_Load and closed in Page_Unload. Every local query, language
    ''' lookup and property lookup uses this connection.
    ''' </summary>
    Private objCnn As New MySqlConnection
    Dim xUtilsFunc As New POSMySQL.POSControl.UtilityFunction
    Dim formatObject As New POSMySQL.POSControl.FormatClass
    ''' <summary>
    ''' The plain document object. When docTypeProperty.IsUseCompareForm is false, every method
    ''' works on this object through its local oData variable. Page_Load creates it fresh on each
    ''' request, so nothing survives a postback; each action reloads the document through
    ''' LoadNewDocument before reading or changing it.
    ''' </summary>
    Dim docData As Document_Data
    ''' <summary>
    ''' The compare-form document. Its MainDocument stands in for docData when IsUseCompareForm is
    ''' true. Its CompareWithMaterialList is read with the same row index as the main document's
    ''' DocDetailList.
    ''' </summary>
    Dim docCompareData As DocumentWithCompareMaterial_Data
    ''' <summary>
    ''' Loaded from objInv for documentTypeID. Its IsUseCompareForm flag picks docData or
    ''' docCompareData in every method. Its CanEditDocDetailOnlyAmount and
    ''' CanReceiveAmountUpToPercent values decide which input fields are rendered and which are read
    ''' back.
    ''' </summary>
    Dim docTypeProperty As DocumentTypeProperty_Data
    ''' <summary>
    ''' Built in Page_Load on the local connection or on the HQ connection. Every document load,
    ''' create, update, cancel and save goes through it.
    ''' </summary>
    Dim objInv As POSInventoryPOROModule.POSInventoryPOROModule
    ''' <summary>
    ''' A fixed en-US culture, so amounts and prices written into input values use the same number
    ''' format whatever the server culture is.
    ''' </summary>
    Dim InvC As CultureInfo
    ''' <summary>
    ''' Overwritten by each ListLangInfo call in SetLanguage. The list left after the last call is
    ''' the one ShowReport reads its header texts from.
    ''' </summary>
    Dim ListLangData As New List(Of Language_Data)
    Private InvId As Integer = 1
    Private langID As Integer = 2
    Private staffID As Integer = 2
    Private staffRoleID As Integer = 2
    Private documentID As Integer = 0
    Private documentShopID As Integer = 0
    ''' <summary>
    ''' Declared as String but initialised from the number 0, so it holds "0" until Page_Load copies
    ''' the requestFormID query value into it.
    ''' </summary>
    Private requestFormID As String = 0
    Private documentTypeID As Integer = 0
    Dim RequestDocumentTypeID As Integer = 0
    ''' <summary>
    ''' Defaults to 3 unless the query string gives a number. It is echoed back into pms_url so that
    ''' pages linked from here keep it.
    ''' </summary>
    Dim TranferDocumentTypeID As Integer = 3
    ''' <summary>
    ''' Page_Load overwrites this from InvenID: 0 when InvenID is 1, and 1 for any other value.
    ''' </summary>
    Private headHQOrBranch As Integer = 0
    ''' <summary>
    ''' A query-string tail that begins with "&amp;". Page_Load builds it, and every redirect and
    ''' opener URL appends it so that the page context (language, staff, document type, template and
    ''' vendor) carries over.
    ''' </summary>
    Private pms_url As String = ""
    ''' <summary>
    ''' Used only for document types 17 and 1002 when InvId is not 1 and the HQ host answers a ping.
    ''' </summary>
    Dim objDBHQ As New POSMySQL.POSControl.CDBUtil
    Private objCnnHQ As New MySqlConnection
    Dim IPServer As String = ""
    Dim DBName As String = ""
    ''' <summary>
    ''' Stays True unless the HQ connection attempt fails. When it is False, Page_Load stops before
    ''' objInv is used.
    ''' </summary>
    Dim checkConHQ As Boolean = True

    'Save text of msg from language file for use in string text below 
    Dim msgSave As String = ""
    Dim msgApprove As String = ""
    Dim msgCancel As String = ""
    Dim msgDelete As String = ""
    ''' <summary>
    ''' Filled by SetLanguage from language group 10005, entry index 4.
    ''' </summary>
    Dim msgCheckHQ As String = ""

    ''' <summary>
    ''' Decides where the HQ server address comes from: 1 means the first IP connection entry,
    ''' anything else means the DBName and DBServer app settings. The save path also uses it to pick
    ''' which connection runs the zero-amount deletes.
    ''' </summary>
    Dim onlineMode As Integer = 1

    ''' <summary>
    ''' Set from the vendorId query value. For document types 1, 39 and 63 it is confirmed against
    ''' the vendors table, together with the group, shop, credit day and term fields below.
    ''' </summary>
    Dim vendorId As Integer = 0
    Dim vendorGroupId As Integer = 0
    Dim vendorShopId As Integer = 0
    Dim creditDay As Integer = 0
    ''' <summary>
    ''' Defaults to 1 and keeps that value only when no vendor row is found. A vendor row with a
    ''' null term sets it to 0.
    ''' </summary>
    Dim creditTerm As Integer = 1

    Dim newDocFromTemplate As Integer '//newDocFromTemplate = 1 is in UseReport page.

    ''' <summary>
    ''' True only when the DisplayCurrentStock query value is exactly 1. It adds a stock column to
    ''' ShowReport and makes the save path store the stock text with each line.
    ''' </summary>
    Dim bolDisplayCurrentStock As Boolean

    ''' <summary>
    ''' Set from program property (3, 1, 24) equal to 1. It adds a supplier code column in both
    ''' report views and widens the footer colspan by one.
    ''' </summary>
    Dim bolDisplaySupplierMaterialCode As Boolean

    ''' <summary>
    ''' Names for the Action query values 1 and 2. Actions 5, 6 and 99 are compared as plain numbers
    ''' in Page_Load.
    ''' </summary>
    Public Enum ActionForm
        LoadOldDocument = 1
        LoadNewDocument = 2
    End Enum


    ''' <summary>
    ''' Reads the page context from the query string, picks the local or HQ inventory module, loads
    ''' the document type property and label texts, and then, on first load only, dispatches on
    ''' Action. Postbacks skip the dispatch; the button handlers reload the document themselves.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Opened before the Try block so that Page_Unload always has a connection object to close.
        objCnn = objDB.EstablishConnection

        Try

            Dim strText As String = ""
            ' The query values are assigned to Integer fields by implicit conversion. A
            ' non-numeric value throws, and the outer Catch shows that message in msgResponse.
            If Not (Request.QueryString("LangID") Is Nothing) Then
                langID = Request.QueryString("LangID")
            End If
            If Not (Request.QueryString("StaffID") Is Nothing) Then
                staffID = Request.QueryString("StaffID")
            End If
            If Not (Request.QueryString("StaffRoleID") Is Nothing) Then
                staffRoleID = Request.QueryString("StaffRoleID")
            End If
            If Not (Request.QueryString("headHQOrBranch") Is Nothing) Then
                headHQOrBranch = Request.QueryString("headHQOrBranch")
            End If
            If IsNumeric(Request.QueryString("InventoryID")) Then
                InvId = Request.QueryString("InventoryID")
            End If

            Dim listShop As New List(Of ClsWebInventory.Shop_Data)
            ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, listShop, strText)
            Dim dtReport As New DataTable

            ' The query text is compared with the number 1. For example, InvenID=1 gives
            ' headHQOrBranch 0, and InvenID=2 gives 1.
            If Request.QueryString("InvenID") = 1 Then
                headHQOrBranch = 0
            Else
                headHQOrBranch = 1
            End If

            ' InvId always takes the InvenID value here, replacing any InventoryID value read
            ' above. This is the value that decides the local or HQ path below.
            InvId = CInt(Request.QueryString("InvenID"))
            requestFormID = Request.QueryString("requestFormID")
            If IsNumeric(Request.QueryString("documentTypeID")) Then
                documentTypeID = CInt(Request.QueryString("documentTypeID"))
            End If
            If IsNumeric(Request.QueryString("RequestDocumentTypeID")) Then
                RequestDocumentTypeID = CInt(Request.QueryString("RequestDocumentTypeID"))
            End If
            If IsNumeric(Request.QueryString("TranferDocumentTypeID")) Then
                TranferDocumentTypeID = CInt(Request.QueryString("TranferDocumentTypeID"))
            End If
            If IsNumeric(Request.QueryString("DocumentShopID")) Then
                documentShopID = CInt(Request.QueryString("DocumentShopID"))
            End If
            If IsNumeric(Request.QueryString("DocumentID")) Then
                documentID = CInt(Request.QueryString("DocumentID"))
            End If
            Dim templateID As Integer = 0
            Dim templateShopID As Integer = 0
            ' Template IDs arrive when the page is reopened after a document was created from a
            ' template. ShowReport needs them to look up hidden materials.
            If IsNumeric(Request.QueryString("TemplateID")) Then
                templateID = CInt(Request.QueryString("TemplateID"))
            End If
            If IsNumeric(Request.QueryString("TemplateShopID")) Then
                templateShopID = CInt(Request.QueryString("TemplateShopID"))
            End If
            '////////FIX PO ROTATE METHOD
            If IsNumeric(Request.QueryString("vendorId")) Then
                vendorId = CInt(Request.QueryString("vendorId"))
            End If

            Dim displayCurrentStock As Integer

            ' Only a value of exactly 1 turns the stock column on. The raw number is still echoed
            ' into pms_url so that the next page sees the same choice.
            If Not (Request.QueryString("DisplayCurrentStock") Is Nothing) Then

                displayCurrentStock = CInt(Request.QueryString("DisplayCurrentStock"))

                If displayCurrentStock = 1 Then
                    bolDisplayCurrentStock = True
                Else
                    bolDisplayCurrentStock = False
                End If

            Else
                displayCurrentStock = 0
                bolDisplayCurrentStock = False
            End If

            If Not (Request.QueryString("NewDocFromTemplate") Is Nothing) Then
                '//this variable = 1 if call from usereport page
                newDocFromTemplate = CInt(Request.QueryString("NewDocFromTemplate"))
            Else
                newDocFromTemplate = 0
            End If

            Dim strTemplate As String = ""

            ' The template tail is added when either ID is non-zero. For example, TemplateID=5 and
            ' TemplateShopID=0 give "&TemplateID=5&TemplateShopID=0", while 0 and 0 give an empty
            ' tail.
            If (templateID = 0) And (templateShopID = 0) Then
                strTemplate = ""
            Else
                strTemplate = "&TemplateID=" & templateID & "&TemplateShopID=" & templateShopID
            End If

            ' The tail starts with "&" so it can follow a "?Action=n" prefix. The InvenID is
            ' copied from the raw query text rather than from InvId.
            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & _
                      "&StaffRoleID=" & staffRoleID & "&headHQOrBranch=" & headHQOrBranch & _
                      "&documentTypeID=" & documentTypeID & "&RequestDocumentTypeID=" & RequestDocumentTypeID & _
                      "&TranferDocumentTypeID=" & TranferDocumentTypeID & _
                      "&InvenID=" & Request.QueryString("InvenID") & "&DisplayCurrentStock=" & displayCurrentStock & "&NewDocFromTemplate=" & newDocFromTemplate & strTemplate

            ' Program property (3, 1, 24) on the local connection. A value of 1 turns on the
            ' supplier material code column.
            If GetProgramPropertyValueInDB(objDB, objCnn, 3, _
                                                        1, _
                                                        24, _
                                                        0) = 1 Then
                bolDisplaySupplierMaterialCode = True
            Else
                bolDisplaySupplierMaterialCode = False
            End If


            '////////FIX PO ROTATE METHOD
            Select Case documentTypeID
                ' Only these document types load vendor data. When no vendors row matches
                ' vendorId, the vendor fields keep their defaults (0, with creditTerm 1).
                Case 1, 39, 63
                    Dim dtVendor As New DataTable
                    dtVendor = objDB.List("SELECT * FROM vendors WHERE vendorid=" & vendorId, objCnn)
                    If dtVendor.Rows.Count > 0 Then
                        vendorId = CInt(dtVendor.Rows(0)("vendorid"))
                        vendorGroupId = CInt(dtVendor.Rows(0)("vendorgroupid"))
                        vendorShopId = CInt(dtVendor.Rows(0)("shopid"))

                        ' A null credit day or term becomes 0 rather than failing in CInt.
                        If Not IsDBNull(dtVendor.Rows(0)("vendorcreditday")) Then
                            creditDay = CInt(dtVendor.Rows(0)("vendorcreditday"))
                        Else
                            creditDay = 0
                        End If

                        If Not IsDBNull(dtVendor.Rows(0)("vendortermofpayment")) Then
                            creditTerm = CInt(dtVendor.Rows(0)("vendortermofpayment"))
                        Else
                            creditTerm = 0
                        End If

                    End If
            End Select

            ' The query text is compared with 6. Any other Action adds the vendor tail to pms_url
            ' and shows the cancel button. Action 6 shows the close button instead and leaves the
            ' vendor tail out.
            If Request.QueryString("Action") <> 6 Then
                pms_url &= "&vendorId=" & vendorId & "&vendorgroupId=" & vendorGroupId & "&vendorshopId=" & vendorShopId & "&creditDay=" & creditDay & "&creditterm=" & creditTerm
                btnCancel.Visible = True
                btnClose.Visible = False
            Else
                btnCancel.Visible = False
                btnClose.Visible = True
            End If

            ' New empty document objects on every request. LoadNewDocument or a create call must
            ' fill them before any render or save step reads them.
            docData = New Document_Data
            docCompareData = New DocumentWithCompareMaterial_Data

            Dim strHref As String = ""
            ' The opener page URL, with Action=1 and the context tail. It is used to send the
            ' opener back when the HQ database cannot be reached.
            strHref = HttpUtility.UrlEncode(requestFormID) & ".aspx?Action=1" & pms_url

            ' Fills formatObject with the number formats for langID. ShowReport reads
            ' MaterialQtyFormat and CurrencyFormat from it.
            xUtilsFunc.FormatParam(formatObject, langID, objCnn)

            InvC = New System.Globalization.CultureInfo("en-US")

            ' Document types 17 and 1002 use the HQ database unless InvId is 1. Every other
            ' document type uses the local connection.
            If documentTypeID = 17 Or documentTypeID = 1002 Then
                If InvId = 1 Then
                    objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
                Else
                    Dim listIPConnect As New List(Of ClsWebInventory.IPConnection_Data)
                    listIPConnect = ClsWebInventory.Shops.GetIPConnection(objDB, objCnn, 1, strText)

                    ' The online mode is read for document type 17 even when documentTypeID is
                    ' 1002.
                    onlineMode = ClsWebInventory.Documents.CheckRequestOnlineMode(objDB, objCnn, 17)

                    ' With onlineMode 1, the first entry of the IP connection list is used. An
                    ' empty list throws here, and the outer Catch reports it.
                    If onlineMode = 1 Then
                        DBName = listIPConnect(0).DatabaseName
                        IPServer = listIPConnect(0).IPConnection
                    Else
                        DBName = ConfigurationManager.AppSettings("DBName")
                        IPServer = ConfigurationManager.AppSettings("DBServer")
                    End If

                    ' A connection is tried only when both the database name and the server
                    ' address are non-empty.
                    If DBName <> "" And IPServer <> "" Then
                        Try
                            ' A ping comes before the connection so that an unreachable host fails
                            ' at once. On failure the form is hidden, the HQ message is shown, and
                            ' a startup script reloads the opener with the document IDs and closes
                            ' this popup.
                            If ClsWebInventory.Shops.PingHost(IPServer) Then

                                objCnnHQ = objDBHQ.EstablishConnection(IPServer, DBName)
                                objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDBHQ, objCnnHQ, staffID, InvId, langID)
                                checkConHQ = True
                            Else
                                condition.Visible = False
                                checkConHQ = False
                                msgResponse.Text = msgCheckHQ

                                Dim strScript1 As String = ""
                                strScript1 = "window.parent.opener.document.location.href='" & HttpUtility.JavaScriptStringEncode(strHref & "&DocumentID=" & HttpUtility.UrlEncode(Request.QueryString("DocumentID")) & "&DocumentShopID=" & HttpUtility.UrlEncode(Request.QueryString("DocumentShopID"))) & "';window.close();"
                                Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", strScript1, True)

                            End If
                        Catch ex As Exception
                            condition.Visible = False
                            checkConHQ = False
                            msgResponse.Text = msgCheckHQ

                            Dim strScript1 As String = ""
                            strScript1 = "window.parent.opener.document.location.href='" & HttpUtility.JavaScriptStringEncode(strHref & "&DocumentID=" & HttpUtility.UrlEncode(Request.QueryString("DocumentID")) & "&DocumentShopID=" & HttpUtility.UrlEncode(Request.QueryString("DocumentShopID"))) & "';window.close();"
                            Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", strScript1, True)
                        End Try
                    End If
                End If
            Else
                objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
            End If

            ' Stops the request when the HQ database could not be reached, so nothing below
            ' touches objInv. The page then only shows the message and runs the redirect script.
            If Not checkConHQ Then Return

            ' Has to run before SetLanguage, because lblMsgRecvUpTo shows
            ' CanReceiveAmountUpToPercent from this property.
            docTypeProperty = objInv.GetDocumentTypePropertyData(documentTypeID)

            SetLanguage()

            ' The Action dispatch runs only on the first request. On postbacks, btnDoload and
            ' btnCancel do their own loading and rendering.
            If Not (Page.IsPostBack) Then

                ' Updates a single line. The id parameter is split on "_" to get the row index,
                ' material and unit, so an id such as "x_3_120_7" updates row 3 with material 120
                ' and unit 7. An empty Qty gives 0, and a non-numeric Qty also leaves 0.
                If Request.QueryString("Action") = ActionForm.LoadOldDocument Then

                    Dim strIDCets As String = ""
                    Dim strMQtyCets As String = ""
                    Dim ddlUnitCets As Integer
                    Dim txtMQtyCets As Integer

                    Dim ddlDepartCets As Integer
                    Dim strMDeptName As String

                    Dim intQtyCets As Decimal
                    Dim intPriceCets As Decimal

                    Dim mDepartCets As Integer
                    Dim strArr() As String
                    Dim intDocID As Integer = 0
                    Dim intDocShopID As Integer = 0

                    intDocID = CInt(Request.QueryString("DocumentID"))

                    intDocShopID = CInt(Request.QueryString("DocumentShopID"))


                    strIDCets = Request.Params("id")
                    strMQtyCets = Request.Params("Qty")

                    ddlDepartCets = CInt(Request.Params("mDept"))

                    strArr = strIDCets.Split("_")
                    txtMQtyCets = CInt(strArr(1))
                    If strMQtyCets = "" Then
                        intQtyCets = 0
                    ElseIf IsNumeric(strMQtyCets) Then
                        intQtyCets = CDec(strMQtyCets)
                    End If

                    ' The document has to be loaded first, because the update writes into the
                    ' loaded docData or docCompareData object.
                    LoadNewDocument(intDocShopID, intDocID, 0, 0, strText)
                    ' Uses the overload without price, so only the amount and unit change. The
                    ' empty ext1 clears any stored stock text.
                    UpdateMaterialInDocDetial(intDocID, intDocShopID, txtMQtyCets, strArr(2), intQtyCets, strArr(3), "", "")


                ElseIf Request.QueryString("Action") = 5 Then

                    ' Document types 17 and 1002 create a request document from the template. All
                    ' other types create a PO or direct RO document.
                    If documentTypeID = 17 Or documentTypeID = 1002 Then
                        pms_url &= "&TemplateID=" & Request.QueryString("documentID") & "&TemplateShopID=" & Request.QueryString("documentShopID")
                        If CreateNewDocument(Request.QueryString("documentID"), Request.QueryString("documentShopID"), strText) Then
                            ' The new document's IDs come from the hidden fields that
                            ' CreateNewDocument set. The redirect reopens this page with Action=2
                            ' so it shows the new document.
                            Response.Redirect("DocumentTemplate_EditMultiMaterials.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "&requestFormID=" & Request.QueryString("requestFormID"))
                        Else
                            btnDoload.Visible = False
                            btnCancel.Visible = False

                            ' On failure the load and cancel buttons are hidden and the result
                            ' text is shown in a browser alert. The text is JavaScript-encoded so
                            ' that quotes cannot break the script.
                            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & HttpUtility.JavaScriptStringEncode(strText) & "');", True)
                        End If
                    Else
                        '///FIX PO ROTATE METHOD
                        pms_url &= "&TemplateID=" & Request.QueryString("documentID") & "&TemplateShopID=" & Request.QueryString("documentShopID")
                        If CreateNewDocumentPORO(Request.QueryString("documentID"), Request.QueryString("documentShopID"), strText) Then
                            Response.Redirect("DocumentTemplate_EditMultiMaterials.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "&requestFormID=" & Request.QueryString("requestFormID"))
                        Else
                            btnDoload.Visible = False
                            btnCancel.Visible = False

                            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & HttpUtility.JavaScriptStringEncode(strText) & "');", True)
                        End If
                    End If
                ElseIf Request.QueryString("Action") = ActionForm.LoadNewDocument Then
                    ' Loads the document named in the query string, then picks the view. The
                    ' forecast view is used only for PurchaseDocument_New with its program
                    ' property turned on; every other case uses the template-based table.
                    LoadNewDocument(documentShopID, documentID, 0, 0, strText)
                    If IsPOUseZenvovexForecastTable() Then
                        ShowReportByForecast()
                    Else
                        ShowReport(CInt(Request.QueryString("TemplateID")), _
                                    CInt(Request.QueryString("TemplateShopID")))
                    End If

                ElseIf Request.QueryString("Action") = 6 Then
                    LoadNewDocument(documentShopID, documentID, 0, 0, strText)
                    If IsPOUseZenvovexForecastTable() Then
                        ShowReportByForecast()
                    Else
                        ShowReport(CInt(Request.QueryString("TemplateID")), _
                                    CInt(Request.QueryString("TemplateShopID")))
                    End If
                ElseIf Request.QueryString("Action") = 99 Then
                    setMaterialInDocDetailTemp()
                End If

            End If

        Catch ex As Exception
            msgResponse.Text = HttpUtility.HtmlEncode(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' True only when the calling form is PurchaseDocument_New and program property (3, 1, 23)
    ''' equals 1. Page_Load and btnCancel use it to choose ShowReportByForecast over ShowReport.
    ''' </summary>
    Private Function IsPOUseZenvovexForecastTable() As Boolean
        If Request.QueryString("requestFormID") = "PurchaseDocument_New" Then
            If GetProgramPropertyValueInDB(objDB, objCnn, 3, _
                                                            1, _
                                                            23, _
                                                            0) = 1 Then

                Return True

            Else

                Return False
            End If
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Sets the label texts from Language02.xml under the application's Resources folder, using
    ''' langID.
    ''' </summary>
    Sub SetLanguage()
        Try
            Dim ErrorNumber As Integer = 0
            Dim LangFile As String = "Language02.xml"
            Dim langText As String = Request.PhysicalApplicationPath
            langText += "\Resources\"
            langText += LangFile
            ' Each ListLangInfo call replaces ListLangData, so the labels below come only from the
            ' third call, group (10009, 3). Indexes 0 to 4 are read directly and throw if the list
            ' is shorter; the Catch swallows that, leaving the remaining labels unset.
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10009, 1, -1, langID, langText)
            'materials code
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10009, 2, -1, langID, langText)
            'materials name
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10009, 3, -1, langID, langText)
            'amount

            lblMaterialCode.Text = ListLangData(0).Lang
            lblMaterialName.Text = ListLangData(1).Lang
            lblAmount.Text = ListLangData(2).Lang
            lblPricePerUnit.Text = ListLangData(4).Lang
            lblUnitName.Text = ListLangData(3).Lang

            ' The supplier code, stock, zero-removal and discount texts are read by index through
            ' GetLangText, with the fixed text passed as the second argument.
            lblMaterialSupplier.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 5, "รหัสวัตถุดิบจากผู้จัดจำหน่าย")
            lblStock.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 6, "สต๊อก")
            chkRemoveZeroAmount.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 7, "ลบรายการที่จำนวนเป็น 0")

            lblDiscount.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 8, "ส่วนลด")
            lblDiscountAmount.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 9, "baht")
            lblDiscountPercent.Text = "%"

            ' Switches to group (10005, 5) only to read the HQ connection message at index 4.
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10005, 5, -1, langID, langText)
            msgCheckHQ = ListLangData(4).Lang

            ' The receive-limit notice ends with the percent from the document type property. For
            ' example, 10 gives "<text> 10 %".
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10007, 5, -1, langID, langText)
            lblMsgRecvUpTo.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 5, "ระบบไม่อนุญาตให้รับสินค้าเกิน") & " " & docTypeProperty.CanReceiveAmountUpToPercent & " %"
            'the report's headers read form 10009's texts
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10009, 3, -1, langID, langText)

        Catch ex As Exception
            Dim msg As String = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Builds the editable material table as HTML in responseText. It skips materials the template
    ''' hides, and for each row writes inputs named by the row's absolute list index (txt_1_i,
    ''' hdf_m1_i and so on). setMaterialInDocDetailTemp reads those same names back.
    ''' </summary>
    Sub ShowReport(ByVal documentTemplateID As Integer, ByVal documentTemplateShopID As Integer)
        Dim responseText As String = ""
        Dim intColspan As Integer

        Dim intMainQty As Decimal
        Dim intLessMainQty As Decimal
        Dim intMainQty2 As Decimal

        Dim oData As POSInventoryPOROModule.Document_Data

        Dim intCountChkDisCount As Integer
        Dim dtDummyCurrentStock As DataTable
        Dim dtHidematerial As DataTable

        Dim intres As Integer
        Dim strSQL As String

        Dim drCheck() As DataRow

        Dim intPaging As Integer = 0

        Dim currentPage As Integer = 0
        Dim totalpage As Integer = 0
        Dim rowcount As Integer = 0
        Dim rowstart As Integer = 0
        Dim rowend As Integer = 0
        Dim intRowClass As Integer = 0
        Dim intCounter As Integer = 0
        Dim intCounter2 As Integer = 0

        Dim IntOrderNum As Integer = 0

        Dim mDate As New Date(Now.Year, Now.AddMonths(-1).Month, Now.AddMonths(-1).Day)

        Dim displayMode As Integer

        Dim strHref As String = ""

        ' displayMode is the page number. A missing ddlDisplay form field means page 1; otherwise
        ' the form value is used, or else the query value.
        If Request.Form("ddlDisplay") Is Nothing Then
            displayMode = 1
        ElseIf IsNumeric(Request.Form("ddlDisplay")) Then
            displayMode = CInt(Request.Form("ddlDisplay"))
        ElseIf IsNumeric(Request.QueryString("ddlDisplay")) Then
            displayMode = CInt(Request.QueryString("ddlDisplay"))
        End If

        ' 1000 rows per page. Paging picks the slice of DocDetailList that gets rendered.
        Dim page_size As Integer = 1000

        Dim pages As Integer = 0

        Dim pagination As String = ""
        Dim Items As Integer = 0

        Dim startIndex As Integer = 0
        Dim endIndex As Integer = 0

        strHref = requestFormID & ".aspx?selMaterial=1" & "&ModeEdit=1" & "&Action=" & 2 & pms_url

        Dim str2 As New System.Text.StringBuilder

        Dim materiallistname As String = ""
        Dim intDocState As Integer = 0
        ' DisplayPrice=1 forces the price, discount and VAT columns. Otherwise the document type's
        ' template setting decides. The save path repeats this exact rule so that it reads the
        ' same field names.
        If Request.QueryString("DisplayPrice") = 1 Then
            intDocState = 1
        Else
            intDocState = ClsWebInventory.Documents.IsDocumentTemplateUsePriceColumn(objDB, objCnn, langID, documentTypeID)
        End If
        '0=not show , 1 = show
        Try
            ' Hidden materials for this template. If the query fails, an empty table is used, so
            ' every material is shown.
            Dim str3 As String = "SELECT * FROM documenttemplatehidematerial WHERE templateid=" & documentTemplateID & " and templateshopid=" & documentTemplateShopID
            dtHidematerial = objDB.List(str3, objCnn)
        Catch ex As Exception
            dtHidematerial = New DataTable
        End Try


        If docTypeProperty.IsUseCompareForm Then
            oData = docCompareData.MainDocument
        Else
            oData = docData
        End If

        If bolDisplayCurrentStock = False Then
            dtDummyCurrentStock = New DataTable
        Else
            ' Builds a comma list of material IDs for the stock query. For example, 10 and 12 give
            ' "10, 12", after Mid strips the trailing ", ". An empty list becomes "-1".
            Dim cstrlistid As String = ""

            For i As Integer = 0 To oData.DocDetailList.Count - 1
                cstrlistid &= oData.DocDetailList(i).MaterialID & ", "
            Next

            If cstrlistid <> "" Then
                cstrlistid = Mid(cstrlistid, 1, Len(cstrlistid) - 2)
            Else
                cstrlistid = "-1"
            End If

            Dim currentDate As Date
            Dim firstDateOfMonth As Date

            ' An unset document date (the default Date value) falls back to the current time.
            ' Stock is then taken from the first day of that month up to that date.
            If oData.DocumentDate = #12:00:00 AM# Then
                currentDate = Now()
            Else
                currentDate = oData.DocumentDate
            End If

            firstDateOfMonth = New Date(currentDate.Year, currentDate.Month, 1)
            ' If the stock query fails, an empty table is used, so every row shows 0 stock.
            Try

                dtDummyCurrentStock = ClsWebInventory.Documents.CreateDummyCurrentStockByMaterial(objDB, objCnn, firstDateOfMonth, currentDate, oData.DocumentShopID, cstrlistid)

            Catch ex As Exception
                dtDummyCurrentStock = New DataTable
            End Try
        End If

        ' The header cells must stay in the same order and under the same conditions as the data
        ' cells written per row below. Otherwise the columns shift.
        str2.Append("<table class=""adminlist"" cellspacing""1"">")
        str2.Append("<thead>")
        str2.Append("<tr style=""height:30px;"">")
        str2.Append("<th style=""width:5%;"">#</th>")
        str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblMaterialCode.Text & "</th>")

        If bolDisplaySupplierMaterialCode Then
            str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblMaterialSupplier.Text & "</th>")
        End If

        str2.Append(" <th nowrap=""nowrap"">" & lblMaterialName.Text & "</th>")

        materiallistname = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 13, "Last Date")
        str2.Append(" <th nowrap=""nowrap"" style=""width:10%;"">" & materiallistname & "</th>")

        materiallistname = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 14, "Last Order")
        str2.Append(" <th nowrap=""nowrap"" style=""width:10%;"">" & materiallistname & "</th>")

        ' The compare column's title depends on the document type: 2; 3 or 46; 25 or 47; or any
        ' other type, which gets the same text as 3 or 46.
        If docTypeProperty.IsUseCompareForm Then   '//Show only if use compare form
            Select Case docTypeProperty.DocumentTypeID
                Case 2
                    materiallistname = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 10, "จำนวนซื้อ")
                Case 3, 46
                    materiallistname = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 11, "จำนวนขอ")
                Case 25, 47
                    materiallistname = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 12, "จำนวนโอน")
                Case Else
                    materiallistname = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 11, "จำนวนขอ")
            End Select
            str2.Append(" <th nowrap=""nowrap"" style=""width:10%;"">" & materiallistname & "</th>")
        End If

        If bolDisplayCurrentStock Then
            str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblStock.Text & "</th>")
        End If

        str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblAmount.Text & "</th>")
        If intDocState = 1 Then
            str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblPricePerUnit.Text & "</th>")
            ' The discount header is left out when the page was opened with NewDocFromTemplate
            ' other than 0, matching the discount cell that is skipped per row.
            If newDocFromTemplate = 0 Then '//Do not show if come from usereport page.
                str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblDiscount.Text & "</th>")
            End If
            str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblVAT.Text & "</th>")
        End If
        str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblUnitName.Text & "</th>")

        str2.Append("</tr>")
        str2.Append("<thead>")

        str2.Append("<tbody>")
        ' Holds the total row count, not the count on the current page. The save path loops from 0
        ' to this count minus 1 and reads the posted fields for each index.
        hdfTotalrecord.Value = "0"
        If oData.DocDetailList.Count > 0 Then
            rowcount = oData.DocDetailList.Count
            hdfTotalrecord.Value = oData.DocDetailList.Count
            ' For example, 2500 rows give 3 pages. Page 2 covers indexes 1000 to 1999, and page 3
            ' covers 2000 to 2499. A page number above the total is clamped to the last page.
            totalpage = CInt(Math.Ceiling(rowcount / page_size))

            If displayMode > totalpage Then
                displayMode = totalpage
                startIndex = (totalpage - 1) * page_size
            Else
                startIndex = (displayMode - 1) * page_size
            End If

            If displayMode = totalpage Then
                endIndex = (rowcount - 1)
            Else
                endIndex = startIndex + (page_size - 1)
            End If

            Dim rowNumber As Integer = 1

            ' i is the index into the full list, so the input names stay absolute across pages.
            ' rowNumber counts only the rows actually shown.
            For i As Integer = startIndex To endIndex

                If intRowClass = 0 Then
                    str2.Append("<tr class=""row1"" >")
                    intRowClass = 1
                Else
                    str2.Append("<tr class=""row0"" >")
                    intRowClass = 0
                End If
                strSQL = "materialid=" & oData.DocDetailList(i).MaterialID
                ' A material listed in the hide table gets no cells and no inputs. Only rows with
                ' no matching hide row are rendered.
                drCheck = dtHidematerial.Select(strSQL)

                If drCheck.GetUpperBound(0) < 0 Then
                    str2.Append("<td style=""text-align:center;"">" & rowNumber & ".</td>")
                    str2.Append("<td>" & oData.DocDetailList(i).MaterialCode & "</td>")

                    If bolDisplaySupplierMaterialCode Then
                        str2.Append("<td>" & oData.DocDetailList(i).SupplierMaterialCode & "</td>")
                    End If

                    str2.Append("<td>" & oData.DocDetailList(i).MaterialName & "</td>")
                    ' A last order date still at its default value shows as an empty cell.
                    If oData.DocDetailList(i).LastOrderDate > #12:00:00 AM# Then
                        str2.Append("<td style=""text-align:center;"">" & Format(oData.DocDetailList(i).LastOrderDate, "dd-MM-yyyy") & "</td>")
                    Else
                        str2.Append("<td style=""text-align:center;""></td>")
                    End If
                    str2.Append("<td style=""text-align:center;"">" & Format(oData.DocDetailList(i).LastOrderDisplayAmount, formatObject.MaterialQtyFormat) & "</td>")

                    ' Shows the original amount from the compare list at the same index. When a
                    ' receive limit is set, a hidden hdf_RecvUpTo_i holds the allowed maximum; for
                    ' example, an original 20 with 10 percent gives 20 × 110 / 100 = 22.
                    ' CheckValidUpdateAmountForCompareDocument checks posted amounts against it.
                    If docTypeProperty.IsUseCompareForm Then
                        If docTypeProperty.CanReceiveAmountUpToPercent > 0 Then
                            Dim decConvert As Decimal = (docCompareData.CompareWithMaterialList(i).OriginalDisplayAmount * (100 + docTypeProperty.CanReceiveAmountUpToPercent)) / 100
                            materiallistname = "<input name=""hdf_RecvUpTo_" & i & """ type=""hidden"" id=""hdf_RecvUpTo_" & i & """ value=""" & Format(decConvert, formatObject.MaterialQtyFormat) & """>"
                        Else
                            materiallistname = ""
                        End If

                        strSQL = Format(docCompareData.CompareWithMaterialList(i).OriginalDisplayAmount, formatObject.MaterialQtyFormat)
                        str2.Append("<td style=""text-align:center;"" id=""tdCompareAmount_" & i & """ runat=""server"" >" & strSQL & materiallistname & "</td>")
                    End If

                    ' The stock from the dummy table is converted before display. When the line
                    ' amount is 0, objInv converts from the small unit to the line's unit.
                    ' Otherwise the result is stock × Amount / UnitSmallAmount; for example, 48 ×
                    ' 2 / 24 = 4.
                    If bolDisplayCurrentStock Then
                        Dim decDummyCurrentStock As Decimal
                        If dtDummyCurrentStock.Rows.Count = 0 Then
                            decDummyCurrentStock = 0
                        Else
                            drCheck = dtDummyCurrentStock.Select("ProductID = " & oData.DocDetailList(i).MaterialID)
                            If drCheck.Length = 0 Then
                                decDummyCurrentStock = 0
                            Else
                                decDummyCurrentStock = CDec(drCheck(0)("Qty"))

                                If oData.DocDetailList(i).Amount = 0 Then
                                    decDummyCurrentStock = objInv.Material_ConvertSmallAmountToLargeAmount(decDummyCurrentStock, oData.DocDetailList(i).UnitSmallID, oData.DocDetailList(i).UnitID)
                                Else
                                    decDummyCurrentStock = (decDummyCurrentStock * oData.DocDetailList(i).Amount) / oData.DocDetailList(i).UnitSmallAmount
                                End If

                            End If
                        End If

                        ' Formatted with two decimals in the fixed culture, followed by the unit
                        ' name. The same text goes into hdf_Stock_i, so that the save path can
                        ' store it with the line.
                        materiallistname = decDummyCurrentStock.ToString("###0.00", InvC) & " " & oData.DocDetailList(i).UnitName
                        strSQL = "<span style=""color:blue;"">" & materiallistname & "</span>"

                        str2.Append("<td style=""text-align:center;"">" & strSQL & "<input name=""hdf_Stock_" & i & """ type=""hidden"" id=""hdf_Stock_" & i & """ value=""" & materiallistname & """></td>")
                    End If
                    'UNIT LARGE Allow edit both
                    str2.Append("<td style=""text-align:center;""><input class=""txtMV"" name=""txt_1_" & i & """ type=""text"" id=""txt_1_" & i & """ value=""" & oData.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & """  style=""width:100%;"" >" & _
                                                          "<input name=""hdf_m1_" & i & """ type=""hidden"" id=""hdf_m1_" & i & """ value=""" & oData.DocDetailList(i).MaterialID & """>" & _
                                                          "<input name=""hdf_u1_" & i & """ type=""hidden"" id=""hdf_u1_" & i & """ value=""" & oData.DocDetailList(i).UnitID & """>" & _
                                                          "<input name=""hdf_mtn1_" & i & """ type=""hidden"" id=""hdf_mtn1_" & i & """ value=""" & oData.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & """>" & _
                                                          "<input name=""hdf_mtm1_" & i & """ type=""hidden"" id=""hdf_mtm1_" & i & """ value=""" & oData.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & """></td>")

                    ' When the document type allows editing only the amount, price, discount and
                    ' VAT are shown as text, with hidden copies (hdf_p_, hdf_dis_per,
                    ' hdf_dis_amount, hdf_v_). Otherwise editable txt_p_, txt_disc_, ddlDisc_ and
                    ' ddlVAT_ fields are written. The save path reads whichever set this same flag
                    ' selects.
                    If intDocState = 1 Then
                        Dim intDisVat As Integer
                        Dim intDisType As Integer
                        Dim intDisFin As Decimal
                        If oData.DocumentTypeProperty.CanEditDocDetailOnlyAmount = 1 Then
                            str2.Append("<td style=""text-align:center;"">" & oData.DocDetailList(i).PricePerUnit.ToString(formatObject.MaterialQtyFormat, InvC) & "<input name=""hdf_p_" & i & """ type=""hidden"" id=""hdf_p_" & i & """ value=""" & oData.DocDetailList(i).PricePerUnit.ToString(formatObject.MaterialQtyFormat, InvC) & """></td>")

                            If newDocFromTemplate = 0 Then '//Do not show if come from usereport page.
                                strSQL = "<input name=""hdf_dis_per" & i & """ type=""hidden"" id=""hdf_dis_per" & i & """ value=""" & oData.DocDetailList(i).DiscountPercent & """>" & _
                                       "<input name=""hdf_dis_amount" & i & """ type=""hidden"" id=""hdf_dis_amount" & i & """ value=""" & oData.DocDetailList(i).DiscountAmount & """>" & _
                                       oData.DocDetailList(i).MaterialDiscount.ToString(formatObject.CurrencyFormat, InvC)
                                str2.Append("<td style=""text-align:center;"">" & strSQL & "</td>")
                            End If
                            str2.Append("<td style=""text-align:center;""><input name=""hdf_v_" & i & """ type=""hidden"" id=""hdf_v_" & i & """ value=""" & oData.DocDetailList(i).MaterialVATType & """>")
                            ' VAT types 0, 1 and 2 get a text label. Any other value leaves only
                            ' the hidden input in the cell.
                            Select Case oData.DocDetailList(i).MaterialVATType
                                Case 0
                                    str2.Append("No VAT")
                                Case 1
                                    str2.Append("Exclude")
                                Case 2
                                    str2.Append("Include")
                            End Select
                            str2.Append("</td>")
                        Else
                            ' The element id adds the material and unit to the index, but the form
                            ' posts by name, and the name txt_p_i is what the save path reads.
                            str2.Append("<td style=""text-align:center;""><input class=""txtMV"" name=""txt_p_" & i & """ type=""text"" id=""txt_p_" &
                                        i & "_" & oData.DocDetailList(i).MaterialID & "_" & oData.DocDetailList(i).UnitID &
                                        """ style=""width:100%;"" value=""" & oData.DocDetailList(i).PricePerUnit.ToString(formatObject.MaterialQtyFormat, InvC) & """>" &
                                        "<input name=""hdf_p_" & i & """ type=""hidden"" id=""hdf_p_" & i & """ value=""" & oData.DocDetailList(i).PricePerUnit.ToString(formatObject.MaterialQtyFormat, InvC) & """></td>")

                            Dim decConvertValue As Decimal
                            Dim intConvertValue As Integer
                            If newDocFromTemplate = 0 Then '//Do not show if come from usereport page.
                                ' The discount is shown as a percent when DiscountPercent is not
                                ' zero, and as an amount otherwise. Option value 2 means percent
                                ' and 1 means amount; the save path reads the same codes.
                                If oData.DocDetailList(i).DiscountPercent <> 0 Then
                                    decConvertValue = oData.DocDetailList(i).DiscountPercent
                                    intConvertValue = 2
                                Else
                                    decConvertValue = oData.DocDetailList(i).DiscountAmount
                                    intConvertValue = 1
                                End If

                                materiallistname = "<input class=""txtMV"" name=""txt_disc_" & i & """ type=""text"" id=""txt_disc_" & i & """ value=""" & decConvertValue.ToString(formatObject.CurrencyFormat, InvC) & """  style=""width:40%;"" >"

                                str2.Append("<td style=""text-align:center;"">" & materiallistname)
                                str2.Append("<select name=""ddlDisc_" & i & """ id=""ddlDisc_" & i & """ style=""width:50%;"">")
                                Select Case intConvertValue
                                    Case 1
                                        str2.Append("<option value=""2"">" & lblDiscountPercent.Text & "</option>")
                                        str2.Append("<option value=""1"" selected=""selected"">" & lblDiscountAmount.Text & "</option>")
                                    Case Else
                                        str2.Append("<option value=""2"" selected=""selected"">" & lblDiscountPercent.Text & "</option>")
                                        str2.Append("<option value=""1"">" & lblDiscountAmount.Text & "</option>")
                                End Select
                                str2.Append("</select>")
                                str2.Append("</td>")
                            End If

                            str2.Append("<td style=""text-align:center;"">")
                            str2.Append("<select name=""ddlVAT_" & i & """ id=""ddlVAT_" & i & """ style=""width:100%;"">")

                            ' The option values are 2 for Include, 0 for No VAT and 1 for Exclude,
                            ' with the line's current type preselected. The posted value goes
                            ' straight to the line's VAT type on save.
                            Select Case oData.DocDetailList(i).MaterialVATType
                                Case 0
                                    str2.Append("<option value=""2"">Include</option>")
                                    str2.Append("<option value=""0"" selected=""selected"">No VAT</option>")
                                    str2.Append("<option value=""1"">Exclude</option>")
                                Case 1
                                    str2.Append("<option value=""2"">Include</option>")
                                    str2.Append("<option value=""0"">No VAT</option>")
                                    str2.Append("<option value=""1""  selected=""selected"">Exclude</option>")
                                Case 2
                                    str2.Append("<option value=""2""  selected=""selected"">Include</option>")
                                    str2.Append("<option value=""0"">No VAT</option>")
                                    str2.Append("<option value=""1"">Exclude</option>")
                            End Select
                            str2.Append("</select>")
                            str2.Append("</td>")
                        End If
                    End If
                    str2.Append("<td>" & oData.DocDetailList(i).UnitName & "</td>")
                    str2.Append("</tr>")
                    rowNumber = rowNumber + 1
                End If
            Next


        End If

        str2.Append("</tbody>")

        str2.Append("<tfoot>")
        str2.Append("<tr style=""height:30px;"">")

        ' The footer spans 9 columns, or 11 with price columns, plus 1 when the supplier code
        ' column is shown. It holds an empty pagination container.
        If bolDisplaySupplierMaterialCode Then
            intColspan = 1
        Else
            intColspan = 0
        End If

        If intDocState = 1 Then
            intColspan = intColspan + 11
        Else
            intColspan = intColspan + 9
        End If

        str2.Append("<td colspan=""" & intColspan & """>")

        str2.Append("<div class=""pagination"">")

        str2.Append("</div>")
        str2.Append("</td>")
        str2.Append("</tr>")
        str2.Append("</tfoot>")

        str2.Append("</table>")

        Me.responseText.InnerHtml = str2.ToString  '//Show materiallist content.

        ' In this view the zero-amount removal checkbox is shown and starts unchecked. The user
        ' ticks it to have zero lines deleted on save.
        chkRemoveZeroAmount.Checked = False
        chkRemoveZeroAmount.Visible = True

    End Sub


    ''' <summary>
    ''' Shows suggested order quantities for PurchaseDocument_New. For each line, current stock in
    ''' the small unit is subtracted from the monthly small-unit amount in the forecast setting
    ''' table, and the rest is converted to the line's large unit, rounded up. That value fills
    ''' txt_1_i unless Action is 6.
    ''' </summary>
    Sub ShowReportByForecast()

        Dim intColspan As Integer

        Dim oData As POSInventoryPOROModule.Document_Data
        Dim objList As List(Of POSInventoryPOROModule.DocumentDetail_Data)
        Dim dtAllZenvovex As New DataTable
        Dim dtAllZenvovexSetting As DataTable
        Dim dtDummyCurrentStock As DataTable
        Dim dtHidematerial As DataTable
        Dim dtTemplateDocumentSetting As DataTable
        Dim tmpCurrentStockTable As String
        Dim decForecast As Decimal

        Dim strSQL As String
        Dim drCheck() As DataRow

        Dim intPaging As Integer = 0

        Dim currentPage As Integer = 0
        Dim totalpage As Integer = 0
        Dim rowcount As Integer = 0
        Dim rowstart As Integer = 0
        Dim rowend As Integer = 0
        Dim intRowClass As Integer = 0
        Dim intCounter As Integer = 0
        Dim intCounter2 As Integer = 0

        Dim IntOrderNum As Integer = 0

        Dim displayMode As Integer

        Dim strHref As String = ""

        Dim page_size As Integer = 1000

        Dim pages As Integer = 0

        Dim pagination As String = ""
        Dim Items As Integer = 0

        Dim startIndex As Integer = 0
        Dim endIndex As Integer = 0

        Dim strMsg As String = ""

        Dim sqlCmd As String

        ' The previous month, taken from one AddMonths(-1) result for year and month. For example,
        ' January 2025 gives month 12 of 2024. The documentaverage query is filtered on that
        ' month, year, document type and shop.
        Dim mDate As New Date(Now.AddMonths(-1).Year, Now.AddMonths(-1).Month, Now.AddMonths(-1).Day)

        If Request.Form("ddlDisplay") Is Nothing Then
            displayMode = 1
        ElseIf IsNumeric(Request.Form("ddlDisplay")) Then
            displayMode = CInt(Request.Form("ddlDisplay"))
        ElseIf IsNumeric(Request.QueryString("ddlDisplay")) Then
            displayMode = CInt(Request.QueryString("ddlDisplay"))
        End If

        Dim arrFirstDateAndLastDateOfMonth As String()

        Dim tmpFirstDateOfMonth As Date
        Dim tmpLastDateOfMonth As Date

        dtTemplateDocumentSetting = New DataTable
        dtAllZenvovexSetting = New DataTable

        dtDummyCurrentStock = New DataTable

        decForecast = 0

        sqlCmd = ""
        ' A temporary table name made from "tmp" plus a GUID without dashes, so that concurrent
        ' requests do not share stock tables. It is dropped at the end of this method.
        tmpCurrentStockTable = "tmp" & CLRUtility.Utilitys.GenerateGUID().Replace("-", "")
        sqlCmd = "select * from documentaverage " & _
                 "where documenttypeid=" & documentTypeID & _
                      " and documentmonth=" & mDate.Month & _
                      " and documentyear=" & mDate.Year & _
                      " and shopid=" & documentShopID

        ' For document types 17 and 1002 with InvId other than 1, the averages come from the HQ
        ' connection; otherwise from the local one.
        If documentTypeID = 17 Or documentTypeID = 1002 Then
            If InvId = 1 Then
                dtAllZenvovex = objDB.List(sqlCmd, objCnn)
            Else
                dtAllZenvovex = objDBHQ.List(sqlCmd, objCnnHQ)
            End If
        Else
            dtAllZenvovex = objDB.List(sqlCmd, objCnn)
        End If

        strHref = requestFormID & ".aspx?selMaterial=1" & "&ModeEdit=1" & "&Action=" & 2 & pms_url

        Dim str2 As New System.Text.StringBuilder

        Dim materiallistname As String = ""
        Dim intDocState As Integer = 0

        ' In this view intDocState only changes the footer colspan. No price columns are rendered.
        intDocState = ClsWebInventory.Documents.IsDocumentTemplateUsePriceColumn(objDB, objCnn, langID, documentTypeID)
        '0=not show , 1 = show

        Try

            dtTemplateDocumentSetting = objDB.List("SELECT * FROM documenttemplatesetting WHERE documenttypeid=" & documentTypeID, objCnn)
            ' Forecast settings per material, matched below once on the line's small unit and once
            ' on its large unit.
            dtAllZenvovexSetting = objDB.List("SELECT * FROM Zenvovex_EstimatePurchaseByUnitSetting", objCnn)

            ' Fills the temporary table with current stock from the first day of this month to
            ' today for the DocumentShopID query value. The table is read back only when creation
            ' reports success.
            If ClsWebInventory.Documents.CreateDummyCurrentStock(objDB, _
                                                                 objCnn, _
                                                                 New Date(Now.Year, Now.Month, 1), _
                                                                 Now.Date, _
                                                                 CInt(Request.QueryString("DocumentShopID")), _
                                                                 tmpCurrentStockTable) = True Then
                dtDummyCurrentStock = objDB.List("SELECT * FROM " & tmpCurrentStockTable, objCnn)
            End If

            ' When no forecast settings exist, a fixed message in msgResponse tells the user to
            ' check the setup; otherwise the message is cleared.
            If dtAllZenvovexSetting.Rows.Count > 0 Then
                msgResponse.Text = ""
            Else
                msgResponse.Text = "ระบบยังไม่ได้กูกกำหนดค่าประมาณการ ตรวจสอบการตั้งค่าประมาณการอีกครั้ง."
            End If


        Catch ex As Exception

        End Try

        str2.Append("<table class=""adminlist"" cellspacing""1"">")
        str2.Append("<thead>")
        str2.Append("<tr style=""height:30px;"">")
        str2.Append("<th style=""width:5%;"">#</th>")
        str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblMaterialCode.Text & "</th>")

        If bolDisplaySupplierMaterialCode Then
            str2.Append(" <th nowrap=""nowrap"">" & lblMaterialSupplier.Text & "</th>")
        End If

        str2.Append(" <th nowrap=""nowrap"">" & lblMaterialName.Text & "</th>")
        ' These headers are fixed texts rather than language-file entries. Their order must match
        ' the cells written per row.
        str2.Append(" <th nowrap=""nowrap"" style=""width:10%;"">สต๊อกปัจจุบัน (หน่วยเล็ก)</th>")

        str2.Append(" <th nowrap=""nowrap"" style=""width:10%;"">ประมาณการ (หน่วยเล็ก)</th>")

        str2.Append(" <th nowrap=""nowrap"" style=""width:10%;"">ยอดสั่งหน่วยเล็ก</th>")

        str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">หน่วยเล็ก</th>")

        str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">ยอดสั่งหน่วยใหญ่</th>")

        str2.Append("<th nowrap=""nowrap"" style=""width:10%;"">หน่วยใหญ่</th>")
        str2.Append("</tr>")
        str2.Append("<thead>")

        str2.Append("<tbody>")
        ''''//Display material list


        If docTypeProperty.IsUseCompareForm = False Then
            objList = docData.DocDetailList
        Else
            objList = docCompareData.MainDocument.DocDetailList
        End If

        If objList.Count > 0 Then
            rowcount = objList.Count
            hdfTotalrecord.Value = objList.Count
            totalpage = CInt(Math.Ceiling(rowcount / page_size))

            If displayMode > totalpage Then
                displayMode = totalpage
                startIndex = (totalpage - 1) * page_size
            Else
                startIndex = (displayMode - 1) * page_size
            End If

            If displayMode = totalpage Then
                endIndex = (rowcount - 1)
            Else
                endIndex = startIndex + (page_size - 1)
            End If

            Dim decStockQty As Decimal
            Dim decUnitsmallAmount As Decimal
            Dim decUnitLargeAmount As Decimal
            Dim decDiffUnitSmall As Decimal
            Dim intUnitLargeRatio As Integer
            Dim decUnitLargeQty As Decimal
            Dim strUnitLargeName As String
            Dim strUnitRelation As String

            For i As Integer = startIndex To endIndex

                If intRowClass = 0 Then
                    str2.Append("<tr class=""row1"" >")
                    intRowClass = 1
                Else
                    str2.Append("<tr class=""row0"" >")
                    intRowClass = 0
                End If

                ' The row number is the absolute index plus one. This view does not filter out
                ' hidden template materials.
                str2.Append("<td style=""text-align:center;"">" & i + 1 & ".</td>")
                str2.Append("<td>" & objList(i).MaterialCode & "</td>")
                If bolDisplaySupplierMaterialCode Then
                    str2.Append("<td>" & objList(i).SupplierMaterialCode & "</td>")
                End If
                str2.Append("<td>" & objList(i).MaterialName & "</td>")

                decStockQty = 0
                decUnitsmallAmount = 0
                decUnitLargeAmount = 0
                decDiffUnitSmall = 0
                decUnitLargeQty = 0

                strUnitLargeName = ""
                strUnitRelation = ""

                strSQL = "productid=" & objList(i).MaterialID

                ' Current stock is matched on productid in the temporary table. A missing row
                ' shows "0" and leaves decStockQty at 0 for the calculation.
                If dtDummyCurrentStock.Rows.Count > 0 Then
                    drCheck = dtDummyCurrentStock.Select(strSQL)
                    If drCheck.GetUpperBound(0) >= 0 Then
                        'current stock from dummy
                        decStockQty = CDec(drCheck(0)("qty"))
                        str2.Append("<td style=""text-align:right;"">" & decStockQty.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                    Else
                        str2.Append("<td>" & "0" & "</td>")
                    End If
                Else
                    str2.Append("<td>" & "0" & "</td>")
                End If

                ' The setting row matched on the line's small unit gives the monthly small-unit
                ' amount. Its UnitLargeName value is kept in strUnitLargeName, which the name cell
                ' and the relation text show.
                strSQL = "materialid=" & objList(i).MaterialID & " and unitsmallid=" & objList(i).UnitSmallID
                If dtAllZenvovexSetting.Rows.Count > 0 Then
                    drCheck = dtAllZenvovexSetting.Select(strSQL)
                    If drCheck.GetUpperBound(0) >= 0 Then
                        'Unit small amount per 1 month
                        decUnitsmallAmount = CDec(drCheck(0)("UnitsmallAmount"))
                        str2.Append("<td style=""text-align:right;"">" & decUnitsmallAmount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        strUnitLargeName = CStr(drCheck(0)("UnitLargeName"))
                    Else
                        str2.Append("<td>" & "0" & "</td>")
                    End If
                Else
                    str2.Append("<td>" & "0" & "</td>")
                End If

                ' The shortfall in the small unit, for example a forecast of 100 minus stock of 30
                ' gives 70. Zero or less means nothing needs ordering.
                decDiffUnitSmall = decUnitsmallAmount - decStockQty

                ' The setting row matched on the line's own unit as the large unit gives
                ' UnitSmallRatio. A positive shortfall is divided by it and rounded up; for
                ' example, 70 / 24 = 2.92 gives 3. With no match the suggestion is 0.
                strSQL = "materialid=" & objList(i).MaterialID & " and unitlargeid=" & objList(i).UnitID
                If dtAllZenvovexSetting.Rows.Count > 0 Then
                    drCheck = dtAllZenvovexSetting.Select(strSQL)

                    If drCheck.GetUpperBound(0) >= 0 Then

                        'Amount of purchase material in small unit
                        If decDiffUnitSmall > 0 Then
                            decUnitLargeQty = decDiffUnitSmall / drCheck(0)("UnitSmallRatio")
                            decUnitLargeQty = Math.Ceiling(decUnitLargeQty)

                        Else
                            decUnitLargeQty = 0
                        End If

                        ' The relation text shows the ratio followed by the two unit names,
                        ' separated by a colon.
                        strUnitRelation = drCheck(0)("UnitSmallRatio") & "  " & strUnitLargeName & " : " & drCheck(0)("UnitLargeName")

                    Else
                        decUnitLargeQty = 0
                    End If
                Else
                    decUnitLargeQty = 0
                End If

                ' A negative or zero shortfall is shown as 0 rather than as a negative order.
                If decDiffUnitSmall > 0 Then
                    str2.Append("<td style=""text-align:right;"">" & decDiffUnitSmall.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                Else
                    str2.Append("<td style=""text-align:right;"">" & "0" & "</td>")
                End If

                str2.Append("<td>" & strUnitLargeName & "</td>")

                ' QueryString lookup ignores case, so "action" reads the same Action value. Action
                ' 6 prefills the saved amounts; otherwise the suggested large-unit quantity is
                ' prefilled. Price and VAT always travel as hidden fields so that the save path
                ' can read them.
                If Request.QueryString("action") = 6 Then
                    str2.Append("<td style=""text-align:center;"">" & "<input class=""txtMV"" name=""txt_1_" & i & """ type=""text"" id=""txt_1_" & i & """ value=""" & objList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & """  style=""width:100%;"" >" & _
                                                          "<input name=""hdf_m1_" & i & """ type=""hidden"" id=""hdf_m1_" & i & """ value=""" & objList(i).MaterialID & """>" & _
                                                          "<input name=""hdf_u1_" & i & """ type=""hidden"" id=""hdf_u1_" & i & """ value=""" & objList(i).UnitID & """>" & _
                                                          "<input name=""hdf_p_" & i & """ type=""hidden"" id=""hdf_p_" & i & """ value=""" & objList(i).PricePerUnit.ToString(formatObject.MaterialQtyFormat, InvC) & """>" & _
                                                          "<input name=""hdf_v_" & i & """ type=""hidden"" id=""hdf_v_" & i & """ value=""" & objList(i).MaterialVATType & """>" & _
                                                          "<input name=""hdf_mtn1_" & i & """ type=""hidden"" id=""hdf_mtn1_" & i & """ value=""" & objList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & """>" & _
                                                          "<input name=""hdf_mtm1_" & i & """ type=""hidden"" id=""hdf_mtm1_" & i & """ value=""" & objList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & """>" & "</td>")
                Else
                    str2.Append("<td style=""text-align:center;"">" & "<input class=""txtMV"" name=""txt_1_" & i & """ type=""text"" id=""txt_1_" & i & """ value=""" & decUnitLargeQty.ToString(formatObject.MaterialQtyFormat, InvC) & """  style=""width:100%;"" >" & _
                                                          "<input name=""hdf_m1_" & i & """ type=""hidden"" id=""hdf_m1_" & i & """ value=""" & objList(i).MaterialID & """>" & _
                                                          "<input name=""hdf_u1_" & i & """ type=""hidden"" id=""hdf_u1_" & i & """ value=""" & objList(i).UnitID & """>" & _
                                                          "<input name=""hdf_p_" & i & """ type=""hidden"" id=""hdf_p_" & i & """ value=""" & objList(i).PricePerUnit.ToString(formatObject.MaterialQtyFormat, InvC) & """>" & _
                                                          "<input name=""hdf_v_" & i & """ type=""hidden"" id=""hdf_v_" & i & """ value=""" & objList(i).MaterialVATType & """>" & _
                                                          "<input name=""hdf_mtn1_" & i & """ type=""hidden"" id=""hdf_mtn1_" & i & """ value=""" & decUnitLargeQty.ToString(formatObject.MaterialQtyFormat, InvC) & """>" & _
                                                          "<input name=""hdf_mtm1_" & i & """ type=""hidden"" id=""hdf_mtm1_" & i & """ value=""" & decUnitLargeQty.ToString(formatObject.MaterialQtyFormat, InvC) & """>" & "</td>")
                End If
                str2.Append("<td>" & strUnitRelation & "</td>")
                str2.Append("</tr>")
            Next
        End If

        str2.Append("</tbody>")

        str2.Append("<tfoot>")
        str2.Append("<tr style=""height:30px;"">")

        If bolDisplaySupplierMaterialCode Then
            intColspan = 1
        Else
            intColspan = 0
        End If

        If intDocState = 1 Then
            intColspan = intColspan + 11
        Else
            intColspan = intColspan + 9
        End If

        str2.Append("<td colspan=""" & intColspan & """>")

        str2.Append("<div class=""pagination"">")

        str2.Append("</div>")
        str2.Append("</td>")
        str2.Append("</tr>")
        str2.Append("</tfoot>")

        str2.Append("</table>")

        ' Drops this request's temporary stock table. Errors are ignored, so a failed drop does
        ' not stop the render.
        Try
            objDB.sqlExecute("drop table " & tmpCurrentStockTable & ";", objCnn)
        Catch ex As Exception

        End Try

        ' Checked and hidden here. The save path deletes zero lines only when the form is not
        ' PurchaseDocument_New, and this view is only used for that form.
        chkRemoveZeroAmount.Checked = True
        chkRemoveZeroAmount.Visible = False

        Me.responseText.InnerHtml = str2.ToString  '//Show materiallist content.

    End Sub

    ''' <summary>
    ''' Loads the document with objInv into docData or docCompareData, depending on the compare
    ''' flag. The hidden ID fields hold the loaded IDs on success and 0 on failure, and later steps
    ''' read them. Every caller here passes 0 for the old document IDs.
    ''' </summary>
    Public Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean
        If Not docTypeProperty.IsUseCompareForm Then
            If objInv.LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docData, resultText) Then
                hdfDocumentID.Value = DocID
                hdfDocumentShopID.Value = ShopID
                Return True
            Else
                hdfDocumentID.Value = 0
                hdfDocumentShopID.Value = 0
                Return False
            End If
        Else
            If objInv.CompareDocument_LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docCompareData, resultText) Then
                hdfDocumentID.Value = DocID
                hdfDocumentShopID.Value = ShopID
                Return True
            Else
                hdfDocumentID.Value = 0
                hdfDocumentShopID.Value = 0
                Return False
            End If
        End If
    End Function


    ''' <summary>
    ''' Creates a request document from the template with today's date into the current document
    ''' object. Its new IDs are copied into the hidden fields, which Page_Load uses to build the
    ''' Action=2 redirect.
    ''' </summary>
    Public Function CreateNewDocument(ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef resultText As String) As Boolean

        Dim oData As POSInventoryPOROModule.Document_Data
        If docTypeProperty.IsUseCompareForm = False Then
            oData = docData
        Else
            oData = docCompareData.MainDocument
        End If

        If objInv.NewRequestDocumentFromTemplate(documentTypeID, InvId, 1, Now().Date, templateID, templateShopID, False, oData, resultText) Then
            hdfDocumentID.Value = oData.DocumentID
            hdfDocumentShopID.Value = oData.DocumentShopID
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The PO or direct RO version of CreateNewDocument, used for every document type other than 17
    ''' and 1002. It writes the new IDs into the hidden fields in the same way.
    ''' </summary>
    Public Function CreateNewDocumentPORO(ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef resultText As String) As Boolean

        Dim oData As POSInventoryPOROModule.Document_Data
        If docTypeProperty.IsUseCompareForm = False Then
            oData = docData
        Else
            oData = docCompareData.MainDocument
        End If

        If objInv.NewPODirectRODocumentFromTemplate(documentTypeID, InvId, Now().Date, templateID, templateShopID, oData, resultText) Then
            hdfDocumentID.Value = oData.DocumentID
            hdfDocumentShopID.Value = oData.DocumentShopID
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The overload without price, used when price columns are hidden. It updates the line at
    ''' indexList with material, amount and unit, passing zeros for the other numeric fields and
    ''' ext1 as the stored stock text.
    ''' </summary>
    Public Function UpdateMaterialInDocDetial(ByVal documentID As Integer, ByVal documentShopID As Integer, ByVal indexList As Integer, ByVal materialId As Integer, ByVal Amount As Decimal, ByVal UnitId As Integer, ByVal ext1 As String, ByRef resultText As String) As Boolean
        Dim oData As POSInventoryPOROModule.Document_Data

        If docTypeProperty.IsUseCompareForm = False Then
            oData = docData
        Else
            oData = docCompareData.MainDocument
        End If

        If Not objInv.UpdateDocDetailForTransferRequest(oData, indexList, _
                                  materialId, _
                                  Amount, UnitId, "", 0, 0, 0, 0, 0, 0, 0, ext1, "", "", "", "", resultText) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The overload with price, used when price columns are shown. It sends price, discount amount,
    ''' discount percent and VAT type to the RO detail update for the line at indexList.
    ''' </summary>
    Public Function UpdateMaterialInDocDetial(ByVal documentID As Integer, ByVal documentShopID As Integer, ByVal indexList As Integer, ByVal materialId As Integer, ByVal Amount As Decimal, ByVal UnitId As Integer, ByVal price As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer, ByRef resultText As String) As Boolean
        Dim oData As POSInventoryPOROModule.Document_Data

        If docTypeProperty.IsUseCompareForm = False Then
            oData = docData
        Else
            oData = docCompareData.MainDocument
        End If

        If Not objInv.UpdateDocDetailForRODocument(oData, indexList, _
                                  materialId, _
                                  Amount, UnitId, _
                                  price, _
                                  discountAmount, discountPercent, vatType, resultText) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Cancels the currently loaded document. The hidden ID fields get the document's IDs whether
    ''' or not the cancel succeeds, so a re-render still points at the same document.
    ''' </summary>
    Public Function CancelDocment(ByRef resultText As String) As Boolean
        Dim oData As POSInventoryPOROModule.Document_Data

        If docTypeProperty.IsUseCompareForm = False Then
            oData = docData
        Else
            oData = docCompareData.MainDocument
        End If

        If objInv.CancelDocument(oData, resultText) Then
            hdfDocumentID.Value = oData.DocumentID
            hdfDocumentShopID.Value = oData.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = oData.DocumentID
            hdfDocumentShopID.Value = oData.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Closes both connections on every request. The HQ connection object exists even when it was
    ''' never opened.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload

        objCnn.Close()
        objCnnHQ.Close()
    End Sub

    ''' <summary>
    ''' Reloads the document and cancels it. On failure it shows the message and renders the table
    ''' again. On success it redirects to SearchDocumentTemplate with Action=5 and the context tail.
    ''' </summary>
    Protected Sub btnCancel_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.ServerClick
        Dim strText As String = ""

        Dim intDocID As Integer = 0
        Dim intDocShopID As Integer = 0

        ' With no Action or Action 1, the IDs come from the hidden fields of the posted page;
        ' otherwise from the DocumentID and DocumentShopID query values.
        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = ActionForm.LoadOldDocument Then
            intDocID = hdfDocumentID.Value
            intDocShopID = hdfDocumentShopID.Value
        Else
            If Not (Request.QueryString("DocumentID") Is Nothing) Then
                intDocID = CInt(Request.QueryString("DocumentID"))
            End If
            If Not (Request.QueryString("DocumentShopID") Is Nothing) Then
                intDocShopID = CInt(Request.QueryString("DocumentShopID"))
            End If
        End If

        ' Page_Load does not load the document on postback, so it must be loaded here before
        ' CancelDocment reads it.
        If LoadNewDocument(intDocShopID, intDocID, 0, 0, strText) Then
            If Not CancelDocment(strText) Then
                msgResponse.Text = strText
                If IsPOUseZenvovexForecastTable() Then
                    ShowReportByForecast()
                Else
                    ShowReport(CInt(Request.QueryString("TemplateID")), _
                                CInt(Request.QueryString("TemplateShopID")))
                End If
            Else
                Response.Redirect("SearchDocumentTemplate.aspx?RequestFormID=" & Request.QueryString("RequestFormID") & "&Action=5" & pms_url)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A postback from the load button saves the posted rows through the same routine that Action
    ''' 99 uses.
    ''' </summary>
    Protected Sub btnDoload_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDoload.ServerClick
        setMaterialInDocDetailTemp()
    End Sub

    ''' <summary>
    ''' Saves the posted table. It reloads the document, writes each posted row into it, optionally
    ''' deletes zero-amount lines, and for types other than 17 and 1002 stores the document with the
    ''' template's vendor. On success, a script reloads the opener with the document IDs and closes
    ''' the popup.
    ''' </summary>
    Sub setMaterialInDocDetailTemp()

        Dim documentID As Integer = 0
        Dim decDiscAmount As Decimal
        Dim decDiscPercent As Decimal
        Dim decConvert As Decimal
        Dim oData As POSInventoryPOROModule.Document_Data
        Dim intConvert As Integer
        Dim intPriceTypeConvert As Integer

        Dim intIndexList As Integer
        Dim intMatID As Integer
        Dim intUnitID As Integer
        Dim decPrice As Decimal

        Dim decMainQty As Decimal
        Dim decLessMainQty As Decimal
        Dim decMainQty2 As Decimal

        Dim intVatType As Integer
        Dim strText As String = ""

        Dim count As Integer = 0

        Dim sCreditDay As String = ""
        Dim strResponse As String = ""
        ' These locals hide the page fields of the same name, and are always read from the query
        ' string.
        Dim documentShopID As Integer = 0

        If docTypeProperty.IsUseCompareForm = False Then
            oData = docData
        Else
            oData = docCompareData.MainDocument
        End If

        If Not (Request.QueryString("DocumentID") Is Nothing) Then
            documentID = CInt(Request.QueryString("DocumentID"))
        End If
        If Not (Request.QueryString("DocumentShopID") Is Nothing) Then
            documentShopID = CInt(Request.QueryString("DocumentShopID"))
        End If

        Dim Result As String = ""
        Dim requestFormID As String = ""

        requestFormID = Request.QueryString("requestFormID")

        ' After Action 6 the opener returns with Action=2; otherwise with Action=1.
        If Request.QueryString("Action") = 6 Then
            Result = HttpUtility.UrlEncode(requestFormID) & ".aspx?Action=2" & pms_url
        Else
            Result = HttpUtility.UrlEncode(requestFormID) & ".aspx?Action=1" & pms_url
        End If

        ' The total row count written by the render step. A missing value converts to 0, and then
        ' no rows are read.
        Dim ItemCount As Integer = CType(Request.Form("hdfTotalRecord"), Integer)

        Dim intDocState As Integer

        ' Must follow the same rule as ShowReport, so that the price field names read here match
        ' the ones that were rendered.
        If Request.QueryString("DisplayPrice") = 1 Then
            intDocState = 1
        Else
            intDocState = ClsWebInventory.Documents.IsDocumentTemplateUsePriceColumn(objDB, objCnn, langID, documentTypeID)
        End If

        Dim sqlCmd As System.Text.StringBuilder

        If LoadNewDocument(documentShopID, documentID, 0, 0, strText) Then
            '//Checking valid amount if system not allow to receive amount up to percent.
            If docTypeProperty.IsUseCompareForm And docTypeProperty.CanReceiveAmountUpToPercent > 0 Then
                If Not CheckValidUpdateAmountForCompareDocument() Then Exit Sub
            End If

            If ItemCount > 0 Then
                Dim ia As Integer = 0
                Dim intDisVat As Integer
                ' Walks every absolute index from 0 to the total minus 1, reading the same field
                ' names the render step wrote.
                Do While ia < ItemCount
                    intDisVat = 0

                    intMatID = CInt(Request.Form("hdf_m1_" & ia))
                    ' A blank or non-numeric amount is saved as 0.
                    If IsNumeric(Request.Form("txt_1_" & ia)) Then
                        decMainQty = CDec(Request.Form("txt_1_" & ia))
                    Else
                        decMainQty = 0
                    End If
                    intUnitID = CInt(Request.Form("hdf_u1_" & ia))
                    decLessMainQty = CDec(Request.Form("hdf_mtn1_" & ia))
                    decMainQty2 = CDec(Request.Form("hdf_mtm1_" & ia))

                    decLessMainQty = decMainQty2 - decMainQty
                    If decMainQty > decMainQty2 Then decLessMainQty = 0

                    If intDocState = 1 Then
                        ' In amount-only documents, price and VAT come back from the hidden
                        ' copies, so they keep their loaded values.
                        If docTypeProperty.CanEditDocDetailOnlyAmount = 1 Then
                            decPrice = CDec(Request.Form("hdf_p_" & ia))
                            intVatType = CInt(Request.Form("hdf_v_" & ia))
                        Else
                            If IsNumeric(Request.Form("txt_p_" & ia)) Then
                                decPrice = CDec(Request.Form("txt_p_" & ia))
                            Else
                                decPrice = 0
                            End If
                            intVatType = CInt(Request.Form("ddlVAT_" & ia))
                        End If

                        decDiscAmount = 0
                        decDiscPercent = 0

                        ' For a percent choice (option 2), the value becomes the percent, capped
                        ' at 100; for example, 150 gives 100. Any other choice, including a
                        ' missing dropdown, treats the value as an amount. Both stay 0 when the
                        ' page came from the report page.
                        If newDocFromTemplate = 0 Then '//Do not update discount if come from usereport page.
                            If docTypeProperty.CanEditDocDetailOnlyAmount = 1 Then
                                decDiscAmount = CDec(Request.Form("hdf_dis_amount" & ia))
                                decDiscPercent = CDec(Request.Form("hdf_dis_per" & ia))
                            Else
                                If Request.Form("txt_disc_" & ia) Is Nothing Then
                                    decConvert = 0
                                ElseIf IsNumeric(Request.Form("txt_disc_" & ia)) = False Then
                                    decConvert = 0
                                Else
                                    decConvert = CDec(Request.Form("txt_disc_" & ia))
                                End If

                                If Request.Form("ddlDisc_" & ia) Is Nothing Then
                                    intConvert = 0
                                Else
                                    intConvert = CInt(Request.Form("ddlDisc_" & ia))
                                End If

                                Select Case intConvert

                                    Case 2
                                        decDiscAmount = 0
                                        decDiscPercent = decConvert
                                        If decDiscPercent > 100 Then decDiscPercent = 100

                                    Case Else
                                        decDiscAmount = decConvert
                                        decDiscPercent = 0
                                End Select
                            End If
                        End If

                        UpdateMaterialInDocDetial(documentID, documentShopID, _
                                                  ia, intMatID, decMainQty, intUnitID, decPrice, _
                                                  decDiscAmount, decDiscPercent, intVatType, strText)
                    Else
                        ' When the stock column was shown, its text from hdf_Stock_i is wrapped in
                        ' a blue span and stored as the line's extra text; otherwise an empty text
                        ' is stored.
                        Dim stockMaterial As String

                        If bolDisplayCurrentStock Then
                            stockMaterial = "<span style=""color:blue;"">" & Request.Form("hdf_Stock_" & ia) & "</span>"
                        Else
                            stockMaterial = ""
                        End If

                        UpdateMaterialInDocDetial(documentID, documentShopID, _
                                                  ia, intMatID, decMainQty, intUnitID, stockMaterial, strText)
                    End If

                    ia = ia + 1
                Loop
            End If
        End If

        Try
            sqlCmd = New System.Text.StringBuilder

            '///Remove material in docdetail that amount is 0.
            If requestFormID <> "PurchaseDocument_New" And chkRemoveZeroAmount.Checked Then
                sqlCmd.Append("delete from docdetailtemp where documentid=" & documentID & " and shopid=" & documentShopID & " and productamount<=0;")
                sqlCmd.Append("delete from docdetail where documentid=" & documentID & " and shopid=" & documentShopID & " and productamount<=0;")
            End If

            ' For types 17 and 1002, the deletes run locally when InvId is 1, on the HQ connection
            ' when onlineMode is 1, and locally otherwise.
            If documentTypeID = 17 Or documentTypeID = 1002 Then
                If InvId = 1 Then


                    objDB.sqlExecute(sqlCmd.ToString, objCnn)
                Else
                    If onlineMode = 1 Then
                        objDB.sqlExecute(sqlCmd.ToString, objCnnHQ)
                    Else
                        objDB.sqlExecute(sqlCmd.ToString, objCnn)
                    End If
                End If
            Else
                objDB.sqlExecute(sqlCmd.ToString, objCnn)

                Dim dt As New DataTable
                ' The vendor comes from the template's vendor row for the TemplateID and
                ' TemplateShopID query values. With no row, the vendor, group, shop, term and
                ' credit values stay 0.
                dt = objDB.List("SELECT b.vendorid,b.vendorgroupid,b.shopid,b.VendorTermOfPayment,b.VendorCreditDay FROM documenttemplate AS a INNER JOIN vendors AS b ON a.vendorid=b.vendorid WHERE a.TemplateID=" & CInt(Request.QueryString("TemplateID")) & " AND a.TemplateShopID=" & CInt(Request.QueryString("TemplateShopID")), objCnn)

                Dim sMSVendor1 As Integer = 0
                Dim sMSVendorGRoup1 As Integer = 0
                Dim sMSShop1 As Integer = 0
                Dim sTerm1 As Integer = 0
                Dim sCredit1 As Integer = 0


                If dt.Rows.Count > 0 Then
                    sMSVendor1 = CInt(dt.Rows(0)("vendorid"))
                    sMSVendorGRoup1 = CInt(dt.Rows(0)("vendorgroupid"))
                    sMSShop1 = CInt(dt.Rows(0)("shopid"))
                    If Not IsDBNull(dt.Rows(0)("VendorCreditDay")) Then sCredit1 = CInt(dt.Rows(0)("VendorCreditDay"))
                    If Not IsDBNull(dt.Rows(0)("VendorTermOfPayment")) Then sTerm1 = CInt(dt.Rows(0)("VendorTermOfPayment"))
                End If

                ' The document is reloaded so that the save sees the updated lines after the
                ' deletes. Type 1 is saved as a PO with term, credit days and the loaded due date;
                ' every other type is saved as a direct RO.
                If LoadNewDocument(documentShopID, documentID, 0, 0, strText) Then
                    Select Case documentTypeID
                        Case 1
                            objInv.SavePODocumentDataIntoDB(oData, InvId, Now().Date, sTerm1, sCredit1, oData.DueDate, sMSVendor1, sMSVendorGRoup1, sMSShop1, "", "", "")
                        Case Else
                            objInv.SaveDirectRODocumentDataIntoDB(oData, InvId, Now().Date, sMSVendor1, sMSVendorGRoup1, sMSShop1, "", "", "")
                    End Select
                End If
            End If
        Catch ex As Exception
            msgResponse.Text = HttpUtility.HtmlEncode(ex.Message)
            Exit Sub
        End Try

        Dim strScript1 As String = ""
        ' The opener URL uses the DocumentID and DocumentShopID from the query string, URL-encoded
        ' and then JavaScript-encoded for the script string.
        strScript1 = "window.parent.opener.document.location.href='" & HttpUtility.JavaScriptStringEncode(Result & "&DocumentID=" & HttpUtility.UrlEncode(Request.QueryString("DocumentID")) & "&DocumentShopID=" & HttpUtility.UrlEncode(Request.QueryString("DocumentShopID"))) & "';window.close();"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", strScript1, True)

    End Sub
    ''' <summary>
    ''' Compares each posted amount with its hidden receive limit. A limit of 0, or a missing one,
    ''' means no check. For example, a limit of 22 with 23 entered calls the client
    ''' AlertForRecvAmountUpTo for that field and returns False at the first such row.
    ''' </summary>
    Private Function CheckValidUpdateAmountForCompareDocument() As Boolean
        For i As Integer = 0 To docCompareData.MainDocument.DocDetailList.Count - 1
            Dim decAmount As Decimal
            Dim decRecvUpTo As Decimal
            If IsNumeric(Request.Form("txt_1_" & i)) Then
                decAmount = CDec(Request.Form("txt_1_" & i))
            Else
                decAmount = 0
            End If

            If IsNumeric(Request.Form("hdf_RecvUpTo_" & i)) Then
                decRecvUpTo = CDec(Request.Form("hdf_RecvUpTo_" & i))
            Else
                decRecvUpTo = 0
            End If

            If decRecvUpTo > 0 And decAmount > decRecvUpTo Then
                ClientScript.RegisterStartupScript(Me.GetType(), "alertRecv", "AlertForRecvAmountUpTo('txt_1_" & i & "');", True)
                Return False
            End If
        Next
        Return True
    End Function
End Class
