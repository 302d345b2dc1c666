Imports System.Xml
Module myapi
    ''' <summary>
    ''' Loads XmlPath, or if no file exists, starts an ElementName root holding an empty MainConfig.
    ''' An existing unparsable file rethrows instead of being overwritten. The document is saved
    ''' either way.
    ''' </summary>
    Public Function CreatXML(ByVal XmlPath As String, ByVal ElementName As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        Try
            doc.Load(XmlPath)
        Catch ex As Exception
            If System.IO.File.Exists(XmlPath) Then Throw
            doc.LoadXml("<" & ElementName & "><MainConfig></MainConfig></" & ElementName & ">")
        End Try
        doc.Save(XmlPath)
        Return doc
    End Function
End Module
