' Renders a tree of data objects (documents, parameter lists, fields, structures, tables and their
' collections) either as plain text or as XML markup. Each public entry point checks the runtime
' type of its argument and hands it to a matching private converter, and the converters then
' recurse downward: a document reaches its parameter list, which reaches field, structure and
' table collections, and these reach single fields. The text and XML converters are overloads that
' share names and differ only in whether they take a StringBuilder or an XmlWriter. The depth
' argument travels along both paths and limits how many generations of child documents are
' rendered.
Imports XPlmComDataTypes

Friend Class FenraTraDataTypeConverter

#Region "Public Functions"

  ''' <summary>
  ''' Converts any FenraTra datatype into a text presentation
  ''' </summary>
  ''' <returns>A readable string</returns>
  Public Shared Function ToString(ByVal pData As Object, Optional ByVal depth As Integer = 2) As String
    ' A null argument gives an empty string without creating a builder.
    If pData Is Nothing Then Return ""

    Dim sb As New System.Text.StringBuilder

    ' The first matching type check wins, so an object that implements several of these interfaces
    ' is rendered by the earliest branch. A type matching no branch yields an empty string.
    If TypeOf (pData) Is IXPlmDocument Then
      ConvertFenraTraDocument(pData, sb, depth)
    ElseIf TypeOf (pData) Is IXPlmDocumentCollection Then
      ConvertFenraTraDocumentCollection(pData, sb, depth)
    ElseIf TypeOf (pData) Is IParameterList Then
      ConvertParameterList(pData, sb)
    ElseIf TypeOf (pData) Is IField Then
      ConvertField(pData, sb)
    ElseIf TypeOf (pData) Is IFieldCollection Then
      ConvertFieldCollection(pData, sb)
    ElseIf TypeOf (pData) Is IFieldCollectionTable Then
      ConvertFieldCollectionTable(pData, sb)
    ElseIf TypeOf (pData) Is IStructure Then
      ConvertStructure(pData, sb)
    ElseIf TypeOf (pData) Is IStructureCollection Then
      ConvertStructureCollection(pData, sb)
    ElseIf TypeOf (pData) Is ITable Then
      ConvertTable(pData, sb)
    ElseIf TypeOf (pData) Is ITableCollection Then
      ConvertTableCollection(pData, sb)
    End If
    Return sb.ToString()
  End Function

#End Region

#Region "To String"

  ''' <summary>
  ''' Writes all attributes of one item on a single line, such as ' id="7" kind="x"', directly above
  ''' the item's own text.
  ''' </summary>
  Private Shared Sub ConvertAttributes(ByVal pData As IFieldCollection, ByVal sb As System.Text.StringBuilder)
    If pData Is Nothing Then Exit Sub
    For Each field As IField In pData
      sb.Append(String.Format(" {0}=""{1}""", field.Name, field.StringValue))
    Next
    ' This runs even when the collection is empty, so every converted item is preceded by a line
    ' that may be blank.
    sb.AppendLine()
  End Sub

  Private Shared Sub ConvertField(ByVal pData As IField, ByVal sb As System.Text.StringBuilder)
    If pData Is Nothing Then Exit Sub
    ConvertAttributes(pData.Attributes, sb)
    ' A field is shown as "Name : Value" after its attribute line.
    sb.AppendLine(String.Format("{0} : {1}", pData.Name, pData.StringValue))
  End Sub

  Private Shared Sub ConvertFieldCollection(ByVal pData As IFieldCollection, ByVal sb As System.Text.StringBuilder)
    If pData Is Nothing Then Exit Sub
    ConvertAttributes(pData.Attributes, sb)
    For Each field As IField In pData
      ConvertField(field, sb)
    Next
  End Sub

  Private Shared Sub ConvertFieldCollectionTable(ByVal pData As IFieldCollectionTable, ByVal sb As System.Text.StringBuilder)
    If pData Is Nothing Then Exit Sub
    ConvertAttributes(pData.Attributes, sb)
    For Each fieldcollection As IFieldCollection In pData
      ' A blank line separates the entries of a collection, and the same pattern is used for
      ' structure, table and document collections.
      sb.AppendLine()
      ConvertFieldCollection(fieldcollection, sb)
    Next
  End Sub

  Private Shared Sub ConvertStructure(ByVal pData As IStructure, ByVal sb As System.Text.StringBuilder)
    If pData Is Nothing Then Exit Sub
    ConvertAttributes(pData.Attributes, sb)
    sb.AppendLine(String.Format("Structure name: {0}", pData.Name))
    ConvertFieldCollection(pData.FieldCollection, sb)
  End Sub

  Private Shared Sub ConvertStructureCollection(ByVal pData As IStructureCollection, ByVal sb As System.Text.StringBuilder)
    If pData Is Nothing Then Exit Sub
    ConvertAttributes(pData.Attributes, sb)
    For Each [structure] As IStructure In pData
      sb.AppendLine()
      ConvertStructure([structure], sb)
    Next
  End Sub

  Private Shared Sub ConvertTable(ByVal pData As ITable, ByVal sb As System.Text.StringBuilder)
    If pData Is Nothing Then Exit Sub
    ConvertAttributes(pData.Attributes, sb)
    sb.AppendLine(String.Format("Table name: {0}", pData.Name))
    ConvertFieldCollectionTable(pData.FieldCollectionTable, sb)
  End Sub

  Private Shared Sub ConvertTableCollection(ByVal pData As ITableCollection, ByVal sb As System.Text.StringBuilder)
    If pData Is Nothing Then Exit Sub
    ConvertAttributes(pData.Attributes, sb)
    For Each table As ITable In pData
      sb.AppendLine()
      ConvertTable(table, sb)
    Next
  End Sub

  Private Shared Sub ConvertParameterList(ByVal pData As IParameterList, ByVal sb As System.Text.StringBuilder)
    If pData Is Nothing Then Exit Sub
    ConvertAttributes(pData.Attributes, sb)
    ' The parts are written in a fixed order: plain fields first, then structures, then tables.
    ConvertFieldCollection(pData.FieldCollection, sb)
    ConvertStructureCollection(pData.StructureCollection, sb)
    ConvertTableCollection(pData.TableCollection, sb)
  End Sub

  Private Shared Sub ConvertFenraTraDocument(ByVal pData As IXPlmDocument, ByVal sb As System.Text.StringBuilder, ByVal level As Integer)
    If pData Is Nothing Then Exit Sub
    ConvertAttributes(pData.Attributes, sb)
    ConvertParameterList(pData.ParameterList, sb)
    ' The depth counts down once per generation. With the default of 2, the root renders its
    ' children at level 1 and its grandchildren at level 0, and the grandchildren's children are
    ' skipped. A negative depth never reaches zero, so recursion goes on until a document has no
    ' child collection.
    If Not level = 0 Then ConvertFenraTraDocumentCollection(pData.Children, sb, level - 1)
  End Sub

  Private Shared Sub ConvertFenraTraDocumentCollection(ByVal pData As IXPlmDocumentCollection, ByVal sb As System.Text.StringBuilder, ByVal level As Integer)
    If pData Is Nothing Then Exit Sub
    ConvertAttributes(pData.Attributes, sb)
    For Each document As IXPlmDocument In pData
      sb.AppendLine()
      ConvertFenraTraDocument(document, sb, level)
    Next
  End Sub

#End Region

#Region "To XML String"

  ''' <summary>
  ''' Converts any FenraTra datatype into a XML presentation
  ''' </summary>
  ''' <returns>A readable XML string</returns>
  Public Shared Function ToXmlString(ByVal pData As Object, Optional ByVal depth As Integer = 2) As String
    ' A null argument gives an empty string before any writer is created.
    If pData Is Nothing Then Return ""

    Dim sb As New System.Text.StringBuilder

    Dim settings As Xml.XmlWriterSettings = New Xml.XmlWriterSettings
    settings.Encoding = New System.Text.UTF8Encoding(False)
    ' With the declaration omitted, the string holds only the element markup.
    settings.OmitXmlDeclaration = True

    Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(sb, settings)
      ' Unlike the text path, IParameterList is checked first. The first matching branch decides
      ' the rendering, and an unmatched type writes nothing, which leaves the result empty.
      If TypeOf (pData) Is IParameterList Then
        ConvertParameterList(pData, writer)

      ElseIf TypeOf (pData) Is IXPlmDocument Then
        ConvertFenraTraDocument(pData, writer, depth)

      ElseIf TypeOf (pData) Is IXPlmDocumentCollection Then
        ConvertFenraTraDocumentCollection(pData, writer, depth)

      ElseIf TypeOf (pData) Is IField Then
        ConvertField(pData, writer)

      ElseIf TypeOf (pData) Is IFieldCollection Then
        ConvertFieldCollection(pData, writer)

      ElseIf TypeOf (pData) Is IFieldCollectionTable Then
        ConvertFieldCollectionTable(pData, writer)

      ElseIf TypeOf (pData) Is IStructure Then
        ConvertStructure(pData, writer)

      ElseIf TypeOf (pData) Is IStructureCollection Then
        ConvertStructureCollection(pData, writer)

      ElseIf TypeOf (pData) Is ITable Then
        ConvertTable(pData, writer)

      ElseIf TypeOf (pData) Is ITableCollection Then
        ConvertTableCollection(pData, writer)

      End If
    End Using

    ' The builder is read only after the Using block has disposed the writer, which flushes any
    ' markup it still buffers.
    Return sb.ToString()
  End Function

  Private Shared Sub ConvertFenraTraDocumentCollection(ByVal pData As IXPlmDocumentCollection, ByVal w As Xml.XmlWriter, ByVal level As Integer)
    ' Collection elements are written even for a null collection, so the XML shape stays the same
    ' and only the content is empty.
    w.WriteStartElement("FenraTraDocumentCollection")
    If Not pData Is Nothing Then
      ' Attributes must be written right after WriteStartElement and before any child element,
      ' because the writer accepts attributes only at that point. Each converter therefore calls
      ' ConvertAttributes first.
      ConvertAttributes(pData.Attributes, w)
      For Each document As IXPlmDocument In pData
        ConvertFenraTraDocument(document, w, level)
      Next
    End If
    w.WriteEndElement()
  End Sub

  Private Shared Sub ConvertFenraTraDocument(ByVal pData As IXPlmDocument, ByVal w As Xml.XmlWriter, ByVal level As Integer)
    w.WriteStartElement("FenraTraDocument")
    If Not pData Is Nothing Then
      ConvertAttributes(pData.Attributes, w)
      ConvertParameterList(pData.ParameterList, w)
      If Not level = 0 Then
        ' The depth counts down here in the same way as in the text path, so depth 2 renders three
        ' generations of FenraTraDocument elements.
        ConvertFenraTraDocumentCollection(pData.Children, w, level - 1)
      End If
    End If
    w.WriteEndElement()
  End Sub

  Private Shared Sub ConvertParameterList(ByVal pData As IParameterList, ByVal w As Xml.XmlWriter)

    w.WriteStartElement("Parameter")
    ' Every part is guarded separately, so a null parameter list still produces a Parameter
    ' element that holds empty FieldCollection, StructureCollection and TableCollection elements.
    ConvertAttributes(If(pData Is Nothing, Nothing, pData.Attributes), w)
    ConvertFieldCollection(If(pData Is Nothing, Nothing, pData.FieldCollection), w)
    ConvertStructureCollection(If(pData Is Nothing, Nothing, pData.StructureCollection), w)
    ConvertTableCollection(If(pData Is Nothing, Nothing, pData.TableCollection), w)
    w.WriteEndElement()

  End Sub

  Private Shared Sub ConvertFieldCollectionTable(ByVal pData As IFieldCollectionTable, ByVal w As Xml.XmlWriter)
    w.WriteStartElement("FieldCollectionTable")
    If Not pData Is Nothing Then
      ConvertAttributes(pData.Attributes, w)
      For Each fieldCollection As IFieldCollection In pData
        ConvertFieldCollection(fieldCollection, w)
      Next
    End If
    w.WriteEndElement()
  End Sub

  Private Shared Sub ConvertTable(ByVal pData As ITable, ByVal w As Xml.XmlWriter)
    ' A null single table writes nothing at all, unlike the collection converters, which always
    ' emit their element.
    If pData Is Nothing Then Exit Sub
    w.WriteStartElement("Table")
    ConvertAttributes(pData.Attributes, w)
    w.WriteStartElement("Name")
    ' The name goes into a child element, and WriteValue escapes any markup characters it
    ' contains.
    w.WriteValue(pData.Name)
    w.WriteEndElement()
    ConvertFieldCollectionTable(pData.FieldCollectionTable, w)
    w.WriteEndElement()
  End Sub

  Private Shared Sub ConvertTableCollection(ByVal pData As ITableCollection, ByVal w As Xml.XmlWriter)
    w.WriteStartElement("TableCollection")
    If Not pData Is Nothing Then
      ConvertAttributes(pData.Attributes, w)
      For Each table As ITable In pData
        ConvertTable(table, w)
      Next
    End If
    w.WriteEndElement()
  End Sub

  Private Shared Sub ConvertStructure(ByVal pData As IStructure, ByVal w As Xml.XmlWriter)
    If pData Is Nothing Then Exit Sub
    w.WriteStartElement("Structure")
    ConvertAttributes(pData.Attributes, w)
    w.WriteStartElement("Name")
    w.WriteValue(pData.Name)
    w.WriteEndElement()
    ConvertFieldCollection(pData.FieldCollection, w)
    w.WriteEndElement()
  End Sub

  Private Shared Sub ConvertStructureCollection(ByVal pData As IStructureCollection, ByVal w As Xml.XmlWriter)
    w.WriteStartElement("StructureCollection")
    If Not pData Is Nothing Then
      ConvertAttributes(pData.Attributes, w)
      For Each [structure] As IStructure In pData
        ConvertStructure([structure], w)
      Next
    End If
    w.WriteEndElement()
  End Sub

  Private Shared Sub ConvertAttributes(ByVal pAttributes As IFieldCollection, ByVal w As Xml.XmlWriter)
    If pAttributes Is Nothing Then Exit Sub
    ' Each attribute field becomes an XML attribute on the element that is currently open, named
    ' after the field and holding its string value.
    For Each myfield As IField In pAttributes
      w.WriteStartAttribute(myfield.Name)
      w.WriteValue(myfield.StringValue)
      w.WriteEndAttribute()
    Next
  End Sub

  Private Shared Sub ConvertField(ByVal pData As IField, ByVal w As Xml.XmlWriter)
    If pData Is Nothing Then Exit Sub
    ' A field becomes a Field element with Name and Value child elements, and its own attributes
    ' sit on the Field element.
    w.WriteStartElement("Field")
    ConvertAttributes(pData.Attributes, w)
    w.WriteStartElement("Name")
    w.WriteValue(pData.Name)
    w.WriteEndElement()
    w.WriteStartElement("Value")
    w.WriteValue(pData.StringValue)
    w.WriteEndElement()
    w.WriteEndElement()
  End Sub

  Private Shared Sub ConvertFieldCollection(ByVal pData As IFieldCollection, ByVal w As Xml.XmlWriter)
    ' Every field in the collection becomes its own Field element, and null entries are skipped by
    ' ConvertField.
    w.WriteStartElement("FieldCollection")
    If Not pData Is Nothing Then
      ConvertAttributes(pData.Attributes, w)
      For Each myfield As IField In pData
        ConvertField(myfield, w)
      Next
    End If
    w.WriteEndElement()
  End Sub

#End Region

End Class
