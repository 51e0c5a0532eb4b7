Imports MySql.Data.MySqlClient
Imports System.Configuration

Namespace POSMySQL.POSControl

    Public Class CDBUtil

        ''' <summary>
        ''' Opens a connection from the POSConnection connection string; the caller must close or
        ''' dispose it.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim cnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("POSConnection").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        Public Function EstablishConnection(ByVal server As String, ByVal database As String) As MySqlConnection
            ' Keeps every setting of POSConnection except server and database, which are swapped,
            ' for example for a shop read by GetIPConnection.
            Dim builder As New MySqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("POSConnection").ConnectionString)
            builder.Server = server
            builder.Database = database
            Dim cnn As New MySqlConnection(builder.ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        'Values are passed as @p0, @p1, ... in the order given.
        Private Function NewCommand(ByVal sql As String, ByVal connection As MySqlConnection, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, connection)
            ' An empty values array adds no parameters, so statements without placeholders run
            ' unchanged.
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

        Public Function List(ByVal sql As String, ByVal connection As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            ' Fill opens a closed connection itself and closes it again afterwards, so List works
            ' on either state.
            Using adapter As New MySqlDataAdapter(NewCommand(sql, connection, values))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal connection As MySqlConnection, ByVal ParamArray values() As Object) As Integer
            ' An empty statement is skipped and reports 0 rows. Otherwise ExecuteNonQuery needs
            ' the connection already open.
            If sql = "" Then Return 0
            Return NewCommand(sql, connection, values).ExecuteNonQuery()
        End Function

    End Class

    Public Class FormatClass
        ''' <summary>
        ''' Defaults that stay in place when formatparam has no row for the language.
        ''' </summary>
        Public MaterialQtyFormat As String = "#,##0.00"
        Public CurrencyFormat As String = "#,##0.00"
    End Class

    Public Class UtilityFunction

        Public Sub FormatParam(ByVal format As FormatClass, ByVal langID As Integer, ByVal connection As MySqlConnection)
            ' CDBUtil holds no state, so a new instance behaves the same as the caller's.
            Dim dt As DataTable = New CDBUtil().List("SELECT materialqtyformat, currencyformat FROM formatparam WHERE langid=@p0", connection, langID)
            If dt.Rows.Count > 0 Then
                format.MaterialQtyFormat = CStr(dt.Rows(0)("materialqtyformat"))
                format.CurrencyFormat = CStr(dt.Rows(0)("currencyformat"))
            End If
        End Sub

    End Class

End Namespace
