Namespace CLRUtility

    Public Class Utilitys
        ''' <summary>
        ''' Returns a new random GUID in the default hyphenated 36-character text form.
        ''' </summary>
        Public Shared Function GenerateGUID() As String
            Return Guid.NewGuid().ToString()
        End Function
    End Class

End Namespace
