Imports System.Xml

Namespace pRoMiSeLanguage

    Public Class Language_Data
        Public Lang As String = ""
    End Class

    Public Class pRoMiSeLanguage

        'The texts of one section of a form in one language; entry i holds the text whose ID is i (empty where the file has none).
        Public Shared Function ListLangInfo(ByVal formID As Integer, ByVal sectionID As Integer, ByVal textID As Integer, ByVal langID As Integer, ByVal fileName As String) As List(Of Language_Data)
            Dim doc As New XmlDocument
            doc.Load(fileName)
            Dim result As New List(Of Language_Data)
            For Each node As XmlNode In doc.SelectNodes("/Language/Form[@ID='" & formID & "']/Section[@ID='" & sectionID & "']/Text[@LangID='" & langID & "']")
                Dim id As Integer = CInt(node.Attributes("ID").Value)
                Do While result.Count <= id
                    result.Add(New Language_Data)
                Loop
                result(id).Lang = node.InnerText
            Next
            Return result
        End Function

    End Class

End Namespace
