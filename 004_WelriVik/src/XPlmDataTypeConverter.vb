' Renders structured data objects as log text: documents, parameter lists, fields, structures,
' tables and their collections. ToString produces indented plain lines, ToXmlString produces XML,
' and both report a proposed file extension through a ByRef argument. Each path walks the object
' hierarchy recursively. Every level passes a secure flag down from ConvertAttributes, and once an
' object's attributes set either masking flag to true, its values and all its descendants' values
' are written as "*****". The shared stack m_docs holds the documents currently being walked, so a
' document that reappears below itself is marked and its children are skipped. m_smallContent, set
' through Config, chooses between the attribute layout and the element layout on the XML path
' only.
Imports System.Text

Friend Class XPlmDataTypeConverter
    
    ''' <summary>
    ''' Holds the documents on the path from the root to the current document. Contains compares
    ''' entries with Equals, and each public entry point empties the stack in its Finally block.
    ''' </summary>
    Private Shared ReadOnly m_docs As Stack = New Stack()
    ''' <summary>
    ''' Starts as True. Only the XmlWriter overloads read it: True writes names and values as
    ''' attributes, False writes them as Name and Value child elements.
    ''' </summary>
    Private Shared m_smallContent As Boolean = True

    ''' <summary>
    ''' Changes the layout only when the field is present. Any value other than "true", in any case,
    ''' switches to the element layout: "TRUE" gives True, while "yes" or an empty value gives
    ''' False.
    ''' </summary>
    Public Shared Sub Config(ByVal pIn As XPlmComDataTypes.IFieldCollection)
        Dim fld As XPlmComDataTypes.IField = pIn.getItemByName("DataConverter.Appearance")
        If fld IsNot Nothing Then
            m_smallContent = "true".Equals(fld.StringValue, StringComparison.InvariantCultureIgnoreCase)
        End If
    End Sub

    ''' <summary>
    ''' proposedExt is set to ".txt" before anything else, so the null and fallback returns leave it
    ''' at ".txt". Only the branches that recognise a type, or that manage to parse XML, change it
    ''' to ".xml".
    ''' </summary>
    Public Shared Function ToString(pData As Object, ByRef proposedExt As String, depth As Integer) As String
        Try
            proposedExt = ".txt"
            If pData Is Nothing Then
                Return ""
            End If

            Dim sb As StringBuilder = New StringBuilder()
            ' The first TypeOf test that matches wins. An object implementing several of these
            ' interfaces is handled by whichever one appears first in this chain.
            If TypeOf pData Is XPlmComDataTypes.IXPlmDocument Then
                proposedExt = ".xml"
                ' depth goes only to the document paths. Every other type is written in full, with
                ' no depth limit.
                ConvertXPlmDocument(TryCast(pData, XPlmComDataTypes.IXPlmDocument), sb, depth, False)
            ElseIf TypeOf pData Is XPlmComDataTypes.IXPlmDocumentCollection Then
                proposedExt = ".xml"
                ConvertXPlmDocumentCollection(TryCast(pData, XPlmComDataTypes.IXPlmDocumentCollection), sb, depth, False, False)
            ElseIf TypeOf pData Is XPlmComDataTypes.IParameterList Then
                proposedExt = ".xml"
                ConvertParameterList(TryCast(pData, XPlmComDataTypes.IParameterList), sb, False)
            ElseIf TypeOf pData Is XPlmComDataTypes.IField Then
                proposedExt = ".xml"
                ConvertField(TryCast(pData, XPlmComDataTypes.IField), sb, False)
            ElseIf TypeOf pData Is XPlmComDataTypes.IFieldCollection Then
                proposedExt = ".xml"
                ConvertFieldCollection(TryCast(pData, XPlmComDataTypes.IFieldCollection), sb, False)
            ElseIf TypeOf pData Is XPlmComDataTypes.IFieldCollectionTable Then
                proposedExt = ".xml"
                ConvertFieldCollectionTable(TryCast(pData, XPlmComDataTypes.IFieldCollectionTable), sb, False)
            ElseIf TypeOf pData Is XPlmComDataTypes.IStructure Then
                proposedExt = ".xml"
                ConvertStructure(TryCast(pData, XPlmComDataTypes.IStructure), sb, False)
            ElseIf TypeOf pData Is XPlmComDataTypes.IStructureCollection Then
                proposedExt = ".xml"
                ConvertStructureCollection(TryCast(pData, XPlmComDataTypes.IStructureCollection), sb, False)
            ElseIf TypeOf pData Is XPlmComDataTypes.ITable Then
                proposedExt = ".xml"
                ConvertTable(TryCast(pData, XPlmComDataTypes.ITable), sb, False)
            ElseIf TypeOf pData Is XPlmComDataTypes.ITableCollection Then
                proposedExt = ".xml"
                ConvertTableCollection(TryCast(pData, XPlmComDataTypes.ITableCollection), sb, False)
            Else
                ' Any other object is written through its string form; one that carries a masking flag
                ' is masked as in ToXmlString. If it parses as XML it is re-indented, otherwise it is
                ' returned unchanged with ".txt".
                Dim str As String = String.Format("{0}", pData)
                ' The raw string is checked before any parsing, so masked content never reaches
                ' the output, neither as text nor as XML.
                If CarriesMaskingFlag(str) Then
                    Return "*****"
                End If
                Try
                    Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
                    doc.LoadXml(str)
                    ' The XML is re-indented with no XML declaration. The result ends up in sb,
                    ' which is returned at the end.
                    Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sb, New System.Xml.XmlWriterSettings With {.Encoding = New System.Text.UTF8Encoding(False), .Indent = True, .OmitXmlDeclaration = True})
                        doc.Save(writer)
                    End Using
                    proposedExt = ".xml"
                Catch ex As System.Exception
                    ' On a parse failure the object's plain string form is returned, and
                    ' proposedExt stays ".txt".
                    Return String.Format("{0}", pData)
                End Try
            End If

            Return sb.ToString()
        Finally
            ' Empties the document stack on every exit, including exceptions, so the next call
            ' starts with no documents on its path.
            m_docs.Clear()
        End Try
    End Function

    ''' <summary>
    ''' True when the string form of an object sets one of the two masking flags to true, in any case.
    ''' </summary>
    Private Shared Function CarriesMaskingFlag(str As String) As Boolean
        ' Matches the exact text with double quotes and no spaces. For example, xdn1="TRUE" is
        ' caught, but xdn1='true' or xdn1 = "true" is not. Or evaluates both searches.
        Return str.IndexOf("xdn1=""true""", StringComparison.InvariantCultureIgnoreCase) >= 0 _
            Or str.IndexOf("x3nc=""true""", StringComparison.InvariantCultureIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Returns the inherited flag ORed with this object's own flags, so a True coming from a parent
    ''' is never turned back to False. Example: with secureContent False and attributes xdn1="true"
    ''' and id="7", it writes id="*****" and returns True.
    ''' </summary>
    Private Shared Function ConvertAttributes(pData As XPlmComDataTypes.IFieldCollection, sb As StringBuilder, recursive As Boolean, secureContent As Boolean) As Boolean
        Dim retVal As Boolean = secureContent
        ' The protection marker is written even when pData is Nothing. In that case no line break
        ' follows it.
        If recursive Then sb.Append(" comlog_recursive_protection=""true""")
        If pData IsNot Nothing Then
            If "true".Equals(pData.getItemByName2("xdn1"), StringComparison.InvariantCultureIgnoreCase) _
                Or "true".Equals(pData.getItemByName2("x3nc"), StringComparison.InvariantCultureIgnoreCase) Then
                retVal = True
            End If
            ' The flag is decided before this loop, so attributes listed before the masking field
            ' are masked as well.
            For Each fld As XPlmComDataTypes.IField In pData
                ' Never write sensitive information
                If "xdn1".Equals(fld.Name, StringComparison.InvariantCultureIgnoreCase) _
                    Or "x3nc".Equals(fld.Name, StringComparison.InvariantCultureIgnoreCase) Then
                    Continue For
                End If

                If retVal Then
                    sb.Append(String.Format(" {0}=""{1}""", fld.Name, "*****"))
                Else
                    sb.Append(String.Format(" {0}=""{1}""", fld.Name, fld.StringValue))
                End If
            Next
            ' The line break is added only when attributes exist, so an object without attributes
            ' adds no empty line.
            sb.AppendLine()
        End If

        Return retVal
    End Function

    Private Shared Sub ConvertField(pData As XPlmComDataTypes.IField, sb As StringBuilder, secureContent As Boolean)
        If pData IsNot Nothing Then
            ' The field's own attributes can switch masking on for this field alone. Sibling
            ' fields receive only the collection's flag.
            If ConvertAttributes(pData.Attributes, sb, False, secureContent) Then
                sb.AppendLine(String.Format("{0} : {1}", pData.Name, "*****"))
            Else
                sb.AppendLine(String.Format("{0} : {1}", pData.Name, pData.StringValue))
            End If
        End If
    End Sub

    Private Shared Sub ConvertFieldCollection(pData As XPlmComDataTypes.IFieldCollection, sb As StringBuilder, secureContent As Boolean)
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, sb, False, secureContent)
            For Each fld As XPlmComDataTypes.IField In pData
                ConvertField(fld, sb, newSecureContent)
            Next
        End If
    End Sub

    Private Shared Sub ConvertFieldCollectionTable(pData As XPlmComDataTypes.IFieldCollectionTable, sb As StringBuilder, secureContent As Boolean)
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, sb, False, secureContent)
            ' Each row is preceded by a blank line so that consecutive collections stay apart in
            ' the text.
            For Each fieldCollection As XPlmComDataTypes.IFieldCollection In pData
                sb.AppendLine()
                ConvertFieldCollection(fieldCollection, sb, newSecureContent)
            Next
        End If
    End Sub

    Private Shared Sub ConvertStructure(pData As XPlmComDataTypes.IStructure, sb As StringBuilder, secureContent As Boolean)
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, sb, False, secureContent)
            sb.AppendLine(String.Format("Structure name: {0}", pData.Name))
            ConvertFieldCollection(pData.FieldCollection, sb, newSecureContent)
        End If
    End Sub

    Private Shared Sub ConvertStructureCollection(pData As XPlmComDataTypes.IStructureCollection, sb As StringBuilder, secureContent As Boolean)
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, sb, False, secureContent)
            For Each structure1 As XPlmComDataTypes.IStructure In pData
                sb.AppendLine()
                ConvertStructure(structure1, sb, newSecureContent)
            Next
        End If
    End Sub

    Private Shared Sub ConvertTable(pData As XPlmComDataTypes.ITable, sb As StringBuilder, secureContent As Boolean)
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, sb, False, secureContent)
            sb.AppendLine(String.Format("Table name: {0}", pData.Name))
            ConvertFieldCollectionTable(pData.FieldCollectionTable, sb, newSecureContent)
        End If
    End Sub

    Private Shared Sub ConvertTableCollection(pData As XPlmComDataTypes.ITableCollection, sb As StringBuilder, secureContent As Boolean)
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, sb, False, secureContent)
            For Each table As XPlmComDataTypes.ITable In pData
                sb.AppendLine()
                ConvertTable(table, sb, newSecureContent)
            Next
        End If
    End Sub

    Private Shared Sub ConvertParameterList(pData As XPlmComDataTypes.IParameterList, sb As StringBuilder, secureContent As Boolean)
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, sb, False, secureContent)
            ConvertFieldCollection(pData.FieldCollection, sb, newSecureContent)
            ' All three sections receive the same flag from the list's attributes. Masking set on
            ' the list therefore covers fields, structures and tables alike.
            ConvertStructureCollection(pData.StructureCollection, sb, newSecureContent)
            ConvertTableCollection(pData.TableCollection, sb, newSecureContent)
        End If
    End Sub

    Private Shared Sub ConvertXPlmDocument(pData As XPlmComDataTypes.IXPlmDocument, sb As StringBuilder, level As Integer, secureContent As Boolean)
        If pData IsNot Nothing Then
            ' The check runs before the push, so recursive is True only when an ancestor is the
            ' same document. Its attributes and parameter list are still written, but its children
            ' are replaced by a notice.
            Dim recursive As Boolean = m_docs.Contains(pData)
            Try
                m_docs.Push(pData)
                Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, sb, recursive, secureContent)
                ConvertParameterList(pData.ParameterList, sb, newSecureContent)
                ' Each step down subtracts one. Depth 0 writes only the root, and depth 1 adds its
                ' direct children. A negative depth never reaches 0, so the walk ends only where
                ' children run out or the recursion notice replaces them.
                If level <> 0 Then
                    ConvertXPlmDocumentCollection(pData.Children, sb, level - 1, newSecureContent, recursive)
                End If
            Finally
                ' The pop sits in Finally so that the stack still matches the current path after
                ' an exception in a nested conversion.
                m_docs.Pop()
            End Try
        End If
    End Sub

    Private Shared Sub ConvertXPlmDocumentCollection(pData As XPlmComDataTypes.IXPlmDocumentCollection, sb As StringBuilder, level As Integer, secureContent As Boolean, recursive As Boolean)
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, sb, False, secureContent)
            ' In the text form, the collection's own attributes are written before the notice. The
            ' XML overload skips them in this case.
            If recursive Then
                sb.AppendLine()
                sb.AppendLine("comlog_recursive_protection: children documents will not be processed again.")
            Else
                For Each doc As XPlmComDataTypes.IXPlmDocument In pData
                    sb.AppendLine()
                    ConvertXPlmDocument(doc, sb, level, newSecureContent)
                Next
            End If
        End If
    End Sub

#Region "XML Conversion"

    ''' <summary>
    ''' Uses the same dispatch as ToString, except that IParameterList is tested first, and
    ''' everything is written through one XmlWriter into sb.
    ''' </summary>
    Public Shared Function ToXmlString(pData As Object, ByRef proposedExt As String, depth As Integer) As String
        Try
            proposedExt = ".txt"
            If pData Is Nothing Then
                Return ""
            End If

            Dim sb As StringBuilder = New StringBuilder()

            Using w As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sb, New System.Xml.XmlWriterSettings With {.Encoding = New System.Text.UTF8Encoding(False), .OmitXmlDeclaration = True, .Indent = True})
                If TypeOf pData Is XPlmComDataTypes.IParameterList Then
                    proposedExt = ".xml"
                    ConvertParameterList(TryCast(pData, XPlmComDataTypes.IParameterList), w, False)
                ElseIf TypeOf pData Is XPlmComDataTypes.IXPlmDocument Then
                    proposedExt = ".xml"
                    ConvertXPlmDocument(TryCast(pData, XPlmComDataTypes.IXPlmDocument), w, depth, False)
                ElseIf TypeOf pData Is XPlmComDataTypes.IXPlmDocumentCollection Then
                    proposedExt = ".xml"
                    ConvertXPlmDocumentCollection(TryCast(pData, XPlmComDataTypes.IXPlmDocumentCollection), w, depth, False, False)
                ElseIf TypeOf pData Is XPlmComDataTypes.IField Then
                    proposedExt = ".xml"
                    ConvertField(TryCast(pData, XPlmComDataTypes.IField), w, False)
                ElseIf TypeOf pData Is XPlmComDataTypes.IFieldCollection Then
                    proposedExt = ".xml"
                    ConvertFieldCollection(TryCast(pData, XPlmComDataTypes.IFieldCollection), w, False)
                ElseIf TypeOf pData Is XPlmComDataTypes.IFieldCollectionTable Then
                    proposedExt = ".xml"
                    ConvertFieldCollectionTable(TryCast(pData, XPlmComDataTypes.IFieldCollectionTable), w, False)
                ElseIf TypeOf pData Is XPlmComDataTypes.IStructure Then
                    proposedExt = ".xml"
                    ConvertStructure(TryCast(pData, XPlmComDataTypes.IStructure), w, False)
                ElseIf TypeOf pData Is XPlmComDataTypes.IStructureCollection Then
                    proposedExt = ".xml"
                    ConvertStructureCollection(TryCast(pData, XPlmComDataTypes.IStructureCollection), w, False)
                ElseIf TypeOf pData Is XPlmComDataTypes.ITable Then
                    proposedExt = ".xml"
                    ConvertTable(TryCast(pData, XPlmComDataTypes.ITable), w, False)
                ElseIf TypeOf pData Is XPlmComDataTypes.ITableCollection Then
                    proposedExt = ".xml"
                    ConvertTableCollection(TryCast(pData, XPlmComDataTypes.ITableCollection), w, False)
                Else
                    Dim str As String = String.Format("{0}", pData)
                    ' Returning here disposes the writer through Using, and the masked text
                    ' replaces any XML.
                    If CarriesMaskingFlag(str) Then
                        Return "*****"
                    End If
                    Try
                        Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
                        doc.LoadXml(str)
                        ' The parsed document is written through the same writer, so the
                        ' indentation settings above apply to it.
                        doc.Save(w)
                        proposedExt = ".xml"
                    Catch ex As System.Exception
                        ' Returns the raw string and leaves proposedExt at ".txt". Anything the
                        ' writer may have put into sb is discarded.
                        Return str
                    End Try
                End If
            End Using

            ' sb is read only after End Using. Disposing the writer flushes it, so reading earlier
            ' could miss buffered output.
            Return sb.ToString()
        Finally
            m_docs.Clear()
        End Try
    End Function

    Private Shared Sub ConvertXPlmDocumentCollection(pData As XPlmComDataTypes.IXPlmDocumentCollection, w As System.Xml.XmlWriter, level As Integer, secureContent As Boolean, recursive As Boolean)
        ' The element is written even for a Nothing collection, which yields an empty
        ' XPlmDocumentCollection element.
        w.WriteStartElement("XPlmDocumentCollection")
        If pData IsNot Nothing Then
            ' In the recursive case only the protection attribute is written. The collection's own
            ' attributes and masking are skipped, since no documents follow.
            If recursive Then
                w.WriteStartAttribute("comlog_recursive_protection")
                w.WriteValue("children documents will not be processed again.")
                w.WriteEndAttribute()
            Else
                Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, w, False, secureContent)
                For Each doc As XPlmComDataTypes.IXPlmDocument In pData
                    ConvertXPlmDocument(doc, w, level, newSecureContent)
                Next
            End If
        End If
        w.WriteEndElement()
    End Sub

    Private Shared Sub ConvertXPlmDocument(pData As XPlmComDataTypes.IXPlmDocument, w As System.Xml.XmlWriter, level As Integer, secureContent As Boolean)
        ' Opened before the null check, so a Nothing document still appears as an empty
        ' XPlmDocument element.
        w.WriteStartElement("XPlmDocument")
        If pData IsNot Nothing Then
            Dim recursive As Boolean = m_docs.Contains(pData)
            Try
                m_docs.Push(pData)
                Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, w, recursive, secureContent)
                ConvertParameterList(pData.ParameterList, w, newSecureContent)
                If level <> 0 Then
                    ConvertXPlmDocumentCollection(pData.Children, w, level - 1, newSecureContent, recursive)
                End If
            Finally
                m_docs.Pop()
            End Try
        End If
        w.WriteEndElement()
    End Sub

    Private Shared Sub ConvertParameterList(pData As XPlmComDataTypes.IParameterList, w As System.Xml.XmlWriter, secureContent As Boolean)
        ' Every child is written even when pData is Nothing. A null list gives a Parameter element
        ' holding empty FieldCollection, StructureCollection and TableCollection elements.
        w.WriteStartElement("Parameter")
        ' For XPlmParameterList, recursive always is false...
        Dim newSecureContent As Boolean = ConvertAttributes(If(pData IsNot Nothing, pData.Attributes, Nothing), w, False, secureContent)
        ConvertFieldCollection(If(pData IsNot Nothing, pData.FieldCollection, Nothing), w, newSecureContent)
        ConvertStructureCollection(If(pData IsNot Nothing, pData.StructureCollection, Nothing), w, newSecureContent)
        ConvertTableCollection(If(pData IsNot Nothing, pData.TableCollection, Nothing), w, newSecureContent)
        w.WriteEndElement()
    End Sub

    Private Shared Sub ConvertFieldCollectionTable(pData As XPlmComDataTypes.IFieldCollectionTable, w As System.Xml.XmlWriter, secureContent As Boolean)
        w.WriteStartElement("FieldCollectionTable")
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, w, False, secureContent)
            For Each fieldCollection As XPlmComDataTypes.IFieldCollection In pData
                ConvertFieldCollection(fieldCollection, w, newSecureContent)
            Next
        End If
        w.WriteEndElement()
    End Sub

    Private Shared Sub ConvertTable(pData As XPlmComDataTypes.ITable, w As System.Xml.XmlWriter, secureContent As Boolean)
        ' Unlike the collection writers, a Nothing table writes no element at all.
        If pData IsNot Nothing Then
            w.WriteStartElement("Table")
            ' Attributes must be written right after WriteStartElement, because XmlWriter cannot
            ' add attributes once child content has started. The table_name attribute likewise
            ' comes before the FieldCollectionTable child.
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, w, False, secureContent)
            If m_smallContent Then
                w.WriteAttributeString("table_name", pData.Name)
            Else
                w.WriteStartElement("Name")
                w.WriteValue(pData.Name)
                w.WriteEndElement()
            End If
            ConvertFieldCollectionTable(pData.FieldCollectionTable, w, newSecureContent)
            w.WriteEndElement()
        End If
    End Sub

    Private Shared Sub ConvertTableCollection(pData As XPlmComDataTypes.ITableCollection, w As System.Xml.XmlWriter, secureContent As Boolean)
        w.WriteStartElement("TableCollection")
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, w, False, secureContent)
            For Each table As XPlmComDataTypes.ITable In pData
                ConvertTable(table, w, newSecureContent)
            Next
        End If
        w.WriteEndElement()
    End Sub

    Private Shared Sub ConvertStructure(pData As XPlmComDataTypes.IStructure, w As System.Xml.XmlWriter, secureContent As Boolean)
        If pData IsNot Nothing Then
            w.WriteStartElement("Structure")
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, w, False, secureContent)
            If m_smallContent Then
                w.WriteAttributeString("structure_name", pData.Name)
            Else
                w.WriteStartElement("Name")
                w.WriteValue(pData.Name)
                w.WriteEndElement()
            End If
            ConvertFieldCollection(pData.FieldCollection, w, newSecureContent)
            w.WriteEndElement()
        End If
    End Sub

    Private Shared Sub ConvertStructureCollection(pData As XPlmComDataTypes.IStructureCollection, w As System.Xml.XmlWriter, secureContent As Boolean)
        w.WriteStartElement("StructureCollection")
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, w, False, secureContent)
            For Each structure1 As XPlmComDataTypes.IStructure In pData
                ConvertStructure(structure1, w, newSecureContent)
            Next
        End If
        w.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Applies the same masking rule as the text overload, but each field becomes an XML attribute
    ''' named after the field. The flag fields themselves are never written.
    ''' </summary>
    Private Shared Function ConvertAttributes(pAttributes As XPlmComDataTypes.IFieldCollection, w As System.Xml.XmlWriter, recursive As Boolean, secureContent As Boolean) As Boolean
        Dim retVal As Boolean = secureContent

        ' Written before the other attributes, so a repeated document shows
        ' comlog_recursive_protection="true" first.
        If recursive Then
            w.WriteStartAttribute("comlog_recursive_protection")
            w.WriteValue("true")
            w.WriteEndAttribute()
        End If

        If pAttributes IsNot Nothing Then
            If "true".Equals(pAttributes.getItemByName2("xdn1"), StringComparison.InvariantCultureIgnoreCase) _
                Or "true".Equals(pAttributes.getItemByName2("x3nc"), StringComparison.InvariantCultureIgnoreCase) Then
                retVal = True
            End If

            For Each fld As XPlmComDataTypes.IField In pAttributes
                ' Never write sensitive information
                If "xdn1".Equals(fld.Name, StringComparison.InvariantCultureIgnoreCase) _
                    Or "x3nc".Equals(fld.Name, StringComparison.InvariantCultureIgnoreCase) Then
                    Continue For
                End If
                w.WriteStartAttribute(fld.Name)
                ' The flag is fixed before the loop, so every attribute of a masked object is
                ' written as "*****".
                If retVal Then
                    w.WriteValue("*****")
                Else
                    w.WriteValue(fld.StringValue)
                End If
                w.WriteEndAttribute()
            Next
        End If

        Return retVal
    End Function

    Private Shared Sub ConvertField(pData As XPlmComDataTypes.IField, w As System.Xml.XmlWriter, secureContent As Boolean)
        If pData IsNot Nothing Then
            w.WriteStartElement("Field")
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, w, False, secureContent)
            ' In the attribute layout an empty value drops field_value entirely. Example: a field
            ' qty with value "" gives Field field_name="qty" with no value attribute. A masked
            ' field always gets field_value="*****".
            If m_smallContent Then
                w.WriteAttributeString("field_name", pData.Name)
                If newSecureContent Then
                    w.WriteAttributeString("field_value", "*****")
                Else
                    Dim v As String = pData.StringValue
                    If v.Length > 0 Then
                        w.WriteAttributeString("field_value", v)
                    End If
                End If
            Else
                w.WriteStartElement("Name")
                w.WriteValue(pData.Name)
                w.WriteEndElement()
                ' In the element layout the Value element is always written, even when it is
                ' empty.
                w.WriteStartElement("Value")
                If newSecureContent Then
                    w.WriteValue("*****")
                Else
                    w.WriteValue(pData.StringValue)
                End If
                w.WriteEndElement()
            End If
            w.WriteEndElement()
        End If
    End Sub

    Private Shared Sub ConvertFieldCollection(pData As XPlmComDataTypes.IFieldCollection, w As System.Xml.XmlWriter, secureContent As Boolean)
        ' Like the other collection writers, it emits an empty FieldCollection element for
        ' Nothing. This keeps the Parameter and Structure layouts the same shape.
        w.WriteStartElement("FieldCollection")
        If pData IsNot Nothing Then
            Dim newSecureContent As Boolean = ConvertAttributes(pData.Attributes, w, False, secureContent)
            For Each fld As XPlmComDataTypes.IField In pData
                ConvertField(fld, w, newSecureContent)
            Next
        End If
        w.WriteEndElement()
    End Sub

#End Region

End Class
