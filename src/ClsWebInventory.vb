Imports MySql.Data.MySqlClient
Imports System.Net.NetworkInformation
Imports pRoMiSeLanguage

Namespace ClsWebInventory

    ''' <summary>
    ''' One shop that a staff role may open, as filled in by InventoryDefault.
    ''' </summary>
    Public Class Shop_Data
        Public ShopID As Integer
        Public ShopName As String = ""
    End Class

    ''' <summary>
    ''' Where a shop's database lives. IPConnection holds the host and DatabaseName the schema, both
    ''' read from shop_data by GetIPConnection.
    ''' </summary>
    Public Class IPConnection_Data
        Public IPConnection As String = ""
        Public DatabaseName As String = ""
    End Class

    Public Class Shops

        'The inventories that the staff role may open.
        Public Shared Function InventoryDefault(ByVal db As POSMySQL.POSControl.CDBUtil, ByVal connection As MySqlConnection, ByVal staffRoleID As Integer, ByVal listShop As List(Of Shop_Data), ByRef resultText As String) As Boolean
            ' The inner join keeps only shops that have a staffroleinventory row for the role. A
            ' role with none adds nothing and still returns True. Rows arrive in ascending shop ID
            ' order.
            Dim dt As DataTable = db.List("SELECT s.shopid, s.shopname FROM shop_data s INNER JOIN staffroleinventory r ON r.shopid=s.shopid " & _
                                          "WHERE r.staffroleid=@p0 ORDER BY s.shopid", connection, staffRoleID)
            For Each row As DataRow In dt.Rows
                ' Results are appended, so entries already in listShop stay in front. Calling
                ' twice with the same list adds the shops twice.
                listShop.Add(New Shop_Data With {.ShopID = CInt(row("shopid")), .ShopName = CStr(row("shopname"))})
            Next
            Return True
        End Function

        Public Shared Function GetIPConnection(ByVal db As POSMySQL.POSControl.CDBUtil, ByVal connection As MySqlConnection, ByVal shopID As Integer, ByRef resultText As String) As List(Of IPConnection_Data)
            Dim result As New List(Of IPConnection_Data)
            ' An unknown shop ID gives an empty list rather than an error. A NULL ipaddress or
            ' databasename makes CStr throw.
            For Each row As DataRow In db.List("SELECT ipaddress, databasename FROM shop_data WHERE shopid=@p0", connection, shopID).Rows
                result.Add(New IPConnection_Data With {.IPConnection = CStr(row("ipaddress")), .DatabaseName = CStr(row("databasename"))})
            Next
            Return result
        End Function

        Public Shared Function PingHost(ByVal host As String) As Boolean
            Using pinger As New Ping
                ' Waits up to 2000 ms for one echo reply; a timeout or an unreachable host gives
                ' False. A host name that cannot be resolved makes Send throw instead of
                ' returning.
                Return pinger.Send(host, 2000).Status = IPStatus.Success
            End Using
        End Function

    End Class

    Public Class Documents

        '1: requests of the type go straight to the head office's database; 0: the head office is named in Web.config.
        Public Shared Function CheckRequestOnlineMode(ByVal db As POSMySQL.POSControl.CDBUtil, ByVal connection As MySqlConnection, ByVal documentTypeID As Integer) As Integer
            Dim dt As DataTable = db.List("SELECT requestonlinemode FROM documenttype WHERE documenttypeid=@p0", connection, documentTypeID)
            ' A document type with no row falls back to 0, so an unknown type uses the head office
            ' named in Web.config.
            If dt.Rows.Count = 0 Then Return 0
            Return CInt(dt.Rows(0)("requestonlinemode"))
        End Function

        '1: the template of the document type shows the price, discount and VAT columns.
        Public Shared Function IsDocumentTemplateUsePriceColumn(ByVal db As POSMySQL.POSControl.CDBUtil, ByVal connection As MySqlConnection, ByVal langID As Integer, ByVal documentTypeID As Integer) As Integer
            Dim dt As DataTable = db.List("SELECT usepricecolumn FROM documenttemplatesetting WHERE documenttypeid=@p0", connection, documentTypeID)
            ' When the type has no template setting, the price columns count as hidden (0).
            If dt.Rows.Count = 0 Then Return 0
            Return CInt(dt.Rows(0)("usepricecolumn"))
        End Function

        'The stock in the small unit on toDate: the balance carried into the month of fromDate,
        'plus what the shop's documents from fromDate to toDate moved; cancelled documents move nothing.
        Private Const CurrentStockSQL As String = _
            "SELECT m.materialid AS ProductID, " & _
            "IFNULL((SELECT b.amount FROM stockbalance b WHERE b.shopid=@p0 AND b.materialid=m.materialid " & _
            "AND b.balanceyear=YEAR(@p1) AND b.balancemonth=MONTH(@p1)), 0) + " & _
            "IFNULL((SELECT SUM(d.unitsmallamount * t.movementinstock) FROM docdetail d " & _
            "INNER JOIN document h ON h.documentid=d.documentid AND h.shopid=d.shopid " & _
            "INNER JOIN documenttype t ON t.documenttypeid=h.documenttypeid " & _
            "WHERE d.materialid=m.materialid AND h.shopid=@p0 AND h.documentstatus<>99 " & _
            "AND h.documentdate BETWEEN @p1 AND @p2), 0) AS Qty FROM materials m"

        Public Shared Function CreateDummyCurrentStockByMaterial(ByVal db As POSMySQL.POSControl.CDBUtil, ByVal connection As MySqlConnection, ByVal fromDate As Date, ByVal toDate As Date, ByVal shopID As Integer, ByVal materialIDs As String) As DataTable
            ' FIND_IN_SET needs a comma list without spaces, so "3, 7" is sent as "3,7" and
            ' matches materials 3 and 7. Both dates are cut to midnight before binding. Example: a
            ' month balance of 10, a receipt of 5 on a type with movementinstock 1 and an issue of
            ' 3 with -1 give Qty 12.
            Return db.List(CurrentStockSQL & " WHERE FIND_IN_SET(m.materialid, @p3)", connection, _
                           shopID, fromDate.Date, toDate.Date, materialIDs.Replace(" ", ""))
        End Function

        Public Shared Function CreateDummyCurrentStock(ByVal db As POSMySQL.POSControl.CDBUtil, ByVal connection As MySqlConnection, ByVal fromDate As Date, ByVal toDate As Date, ByVal shopID As Integer, ByVal tableName As String) As Boolean
            ' Stores the same per-material ProductID/Qty rows, for every material, in a new table
            ' named tableName. CREATE TABLE fails if that name already exists. Only @p0 to @p2 are
            ' bound here.
            db.sqlExecute("CREATE TABLE " & tableName & " AS " & CurrentStockSQL, connection, shopID, fromDate.Date, toDate.Date)
            Return True
        End Function

    End Class

    Public Class InventoryUtil

        Public Shared Function GetLangText(ByVal list As List(Of Language_Data), ByVal index As Integer, ByVal defaultText As String) As String
            ' An index past the end or an empty text both fall back to defaultText; with 3
            ' entries, index 5 returns defaultText. A negative index throws from the list indexer.
            If index < list.Count AndAlso list(index).Lang <> "" Then Return list(index).Lang
            Return defaultText
        End Function

    End Class

End Namespace
