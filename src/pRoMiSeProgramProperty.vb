Imports MySql.Data.MySqlClient

Namespace pRoMiSeProgramProperty

    Public Class ProgramPropertyFunction

        'The value of a program property; a property that is not set reads 0.
        Public Shared Function GetProgramPropertyValueInDB(ByVal db As POSMySQL.POSControl.CDBUtil, ByVal connection As MySqlConnection, ByVal programTypeID As Integer, ByVal shopID As Integer, ByVal propertyID As Integer, ByVal keyID As Integer) As Integer
            Dim dt As DataTable = db.List("SELECT propertyvalue FROM programpropertyvalue WHERE programtypeid=@p0 AND shopid=@p1 AND propertyid=@p2 AND keyid=@p3", _
                                          connection, programTypeID, shopID, propertyID, keyID)
            ' A row must match all four keys. A NULL or non-numeric propertyvalue makes CInt throw
            ' rather than read 0.
            If dt.Rows.Count = 0 Then Return 0
            Return CInt(dt.Rows(0)("propertyvalue"))
        End Function

    End Class

End Namespace
