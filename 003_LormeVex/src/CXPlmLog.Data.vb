Partial Friend Class CXPlmLog
    ''' <summary>
    ''' The XML of a document for the log4net property xplm_data, in the attribute form of
    ''' convertXmlString and followed by a line break. Any other object gives "".
    ''' </summary>
    ''' <param name="omHasInfo">True when there is XML to print, which also decides whether the document goes to a data file.</param>
    Private Function getXMLStringFromXPlmObject(ByVal imXPlmObject As Object, ByRef omHasInfo As Boolean) As String
        omHasInfo = False
        Dim lDocument As XPlmComDataTypes.IXPlmDocument = TryCast(imXPlmObject, XPlmComDataTypes.IXPlmDocument)
        If lDocument Is Nothing Then Return ""
        Dim lXml As String = convertXmlString(lDocument.toXMLString())
        If String.IsNullOrEmpty(lXml) Then Return ""
        omHasInfo = True
        Return lXml & Environment.NewLine
    End Function
End Class
