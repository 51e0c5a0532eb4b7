Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

'Calls the page on the running host as a browser would, and reads and writes the databases behind it.
Public Class PageClient

    Public Const BaseUrl As String = "http://127.0.0.1:8080/"
    Public Const LocalDB As String = "inventory"
    ''' <summary>
    ''' LocalDB and HeadOfficeDB name the two schemas on the one server that Execute connects to.
    ''' </summary>
    Public Const HeadOfficeDB As String = "inventory_hq"

    ''' <summary>
    ''' Redirects are not followed, so a test sees the redirect status and its Location header
    ''' itself. All calls share this one client.
    ''' </summary>
    Private Shared ReadOnly client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
    ''' <summary>
    ''' Starts from the low 20 bits of the tick count times 100, so separate runs rarely reuse IDs;
    ''' ticks masking to 5 start at 500.
    ''' </summary>
    Private Shared lastID As Integer = (Environment.TickCount And &HFFFFF) * 100

    Public Shared Function NewID() As Integer
        ' Interlocked keeps IDs unique when tests run in parallel.
        Return Threading.Interlocked.Increment(lastID)
    End Function

    Public Shared Function PageUrl(ByVal query As String) As String
        Return BaseUrl & "DocumentTemplate_EditMultiMaterials.aspx?" & query
    End Function

    Public Shared Function GetPage(ByVal query As String) As HttpResponseMessage
        ' .Result blocks the calling thread until the response arrives.
        Return client.GetAsync(PageUrl(query)).Result
    End Function

    Public Shared Function Html(ByVal response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Public Shared Function Post(ByVal url As String, ByVal fields As Dictionary(Of String, String)) As HttpResponseMessage
        Return client.PostAsync(url, New FormUrlEncodedContent(fields)).Result
    End Function

    'The fields that the page's form posts (inputs other than check boxes), as a browser would send them.
    Public Shared Function FormFields(ByVal pageHtml As String) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        ' This is a regex scan, not an HTML parser: attributes need double quotes, and textarea
        ' and select values are not collected. Every check box is skipped, checked or not, so
        ' tests must add the ones they want posted.
        For Each input As Match In Regex.Matches(pageHtml, "<input[^>]*>")
            Dim name As Match = Regex.Match(input.Value, "name=""([^""]*)""")
            If Not name.Success OrElse input.Value.Contains("type=""checkbox""") Then Continue For
            Dim value As Match = Regex.Match(input.Value, "value=""([^""]*)""")
            ' A later input with the same name overwrites an earlier one. Values are HTML-decoded,
            ' so &amp; posts as &.
            fields(name.Groups(1).Value) = If(value.Success, WebUtility.HtmlDecode(value.Groups(1).Value), "")
        Next
        Return fields
    End Function

    'Posts the page back with the button as event target, after setting the given fields.
    Public Shared Function PostBack(ByVal query As String, ByVal button As String, ByVal ParamArray nameValues() As String) As HttpResponseMessage
        ' Fetches a fresh page first, so hidden fields such as __VIEWSTATE come from the server.
        Dim fields As Dictionary(Of String, String) = FormFields(Html(GetPage(query)))
        fields("__EVENTTARGET") = button
        ' nameValues alternates name and value. An odd count makes the last i + 1 fall outside the
        ' array.
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            fields(nameValues(i)) = nameValues(i + 1)
        Next
        Return Post(PageUrl(query), fields)
    End Function

    Public Shared Function Execute(ByVal database As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        ' Each call opens and disposes its own connection. One call may hold several statements
        ' separated by semicolons, as AddMaterial sends.
        Using cnn As New MySqlConnection("Server=127.0.0.1;Port=3307;Uid=root;Pwd=;SslMode=Disabled;CharSet=utf8mb4;Database=" & database)
            cnn.Open()
            Dim cmd As New MySqlCommand(sql, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim dt As New DataTable
            ' Statements that return no rows still run here and leave dt empty.
            Using reader As MySqlDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        End Using
    End Function

    Public Shared Function Value(ByVal database As String, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Dim dt As DataTable = Execute(database, sql, values)
        ' Nothing for no rows lets callers tell a missing row from a zero. A NULL column comes
        ' back as DBNull.
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)(0)
    End Function

    'A material whose large unit (same ID, "Box") holds ratio of its small unit ("Piece").
    Public Shared Function AddMaterial(ByVal database As String, ByVal ratio As Decimal) As Integer
        Dim id As Integer = NewID()
        ' The materials insert depends on that table's column order.
        Execute(database, "INSERT INTO unitsmall VALUES (@p0, 'Piece'); INSERT INTO unitlarge VALUES (@p0, 'Box', @p0, @p1); " & _
                          "INSERT INTO materials VALUES (@p0, CONCAT('M', @p0), CONCAT('Material ', @p0), CONCAT('S', @p0), @p0, 1)", id, ratio)
        Return id
    End Function

    Public Shared Sub AddDocument(ByVal database As String, ByVal documentID As Integer, ByVal shopID As Integer, ByVal documentTypeID As Integer, ByVal documentDate As Date, ByVal status As Integer, _
                                  ByVal ParamArray materialAmounts() As Decimal)
        ' The document date doubles as the due date.
        Execute(database, "INSERT INTO document (documentid, shopid, documenttypeid, documentdate, duedate, documentstatus) VALUES (@p0, @p1, @p2, @p3, @p3, @p4)", _
                documentID, shopID, documentTypeID, documentDate, status)
        ' materialAmounts alternates material ID and amount in boxes. The small amount comes from
        ' that material's ratio, so (id, 2) at ratio 12 stores 24. A material with no unitlarge
        ' row inserts no line.
        For i As Integer = 0 To materialAmounts.Length - 1 Step 2
            Execute(database, "INSERT INTO docdetail (documentid, shopid, materialid, unitlargeid, productamount, unitsmallamount) " & _
                              "SELECT @p0, @p1, @p2, @p2, @p3, @p3 * unitlargeratio FROM unitlarge WHERE unitlargeid=@p2", _
                    documentID, shopID, CInt(materialAmounts(i)), materialAmounts(i + 1))
        Next
    End Sub

    Public Shared Sub AddTemplate(ByVal database As String, ByVal templateID As Integer, ByVal vendorID As Integer, ByVal ParamArray materialAmountPrices() As Decimal)
        ' Templates here always belong to template shop 1, and each line uses the material's ID as
        ' its large unit.
        Execute(database, "INSERT INTO documenttemplate (templateid, templateshopid, vendorid) VALUES (@p0, 1, @p1)", templateID, vendorID)
        ' materialAmountPrices holds triples of material ID, amount and price.
        For i As Integer = 0 To materialAmountPrices.Length - 1 Step 3
            Execute(database, "INSERT INTO documenttemplatedetail VALUES (@p0, 1, @p1, @p1, @p2, @p3)", _
                    templateID, CInt(materialAmountPrices(i)), materialAmountPrices(i + 1), materialAmountPrices(i + 2))
        Next
    End Sub

    Public Shared Function Amount(ByVal database As String, ByVal documentID As Integer, ByVal shopID As Integer, ByVal materialID As Integer) As Decimal
        ' CDec of Nothing gives 0, so a missing line reads as amount 0.
        Return CDec(Value(database, "SELECT productamount FROM docdetail WHERE documentid=@p0 AND shopid=@p1 AND materialid=@p2", documentID, shopID, materialID))
    End Function

End Class
