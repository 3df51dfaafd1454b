Imports Saxon.Api

''' <summary>
''' Each test gets its own temporary folder holding an input document with two items, a and b.
''' </summary>
Public Class XslTransformerTests
    Implements IDisposable

    Private ReadOnly m_dir As String = Path.Combine(Path.GetTempPath(), "BrileTiaXsl" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_dir)
        File.WriteAllText(Path.Combine(m_dir, "in.xml"), "<items><item>a</item><item>b</item></items>")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_dir, True)
    End Sub

    Private Shared Function Stylesheet(template As String) As String
        ' XSLT 1.0 with the XML declaration omitted, so results can be compared as plain strings
        ' such as "<n>2</n>".
        Return "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:output method=""xml"" omit-xml-declaration=""yes""/>" &
               "<xsl:template match=""/"">" & template & "</xsl:template></xsl:stylesheet>"
    End Function

    ''' <summary>
    ''' Runs the compiled transformer on in.xml and returns what it wrote to out.xml. The base URI
    ''' ends with a slash so that relative references resolve inside the folder.
    ''' </summary>
    Private Function Transform(transformer As XsltTransformer) As String
        Dim output As String = Path.Combine(m_dir, "out.xml")
        Using input As New FileStream(Path.Combine(m_dir, "in.xml"), FileMode.Open, FileAccess.Read)
            transformer.SetInputStream(input, New Uri(m_dir & "/"))
            Dim serializer As New Serializer()
            serializer.SetOutputFile(output)
            transformer.Run(serializer)
        End Using
        Return File.ReadAllText(output)
    End Function

    <Fact>
    Public Sub CompilesFromFileAndRecompilesWhenItChanges()
        Dim xsl As String = Path.Combine(m_dir, "list.xsl")
        File.WriteAllText(xsl, Stylesheet("<n><xsl:value-of select=""count(//item)""/></n>"))
        ' With True the stylesheet file is watched and recompiled when it changes; with False it
        ' is compiled once.
        Dim transformer As New FenraTraXSLTransformer(xsl, True)
        Dim fixedTransformer As New FenraTraXSLTransformer(xsl, False)
        Assert.True(transformer.isExtern)
        Assert.Equal("<n>2</n>", Transform(transformer.XSL))

        File.WriteAllText(xsl, Stylesheet("<first><xsl:value-of select=""//item[1]""/></first>"))
        ' The write time is moved a minute ahead so that the change is seen even when the rewrite
        ' falls within the same timestamp.
        File.SetLastWriteTime(xsl, DateTime.Now.AddMinutes(1))
        Assert.Equal("<first>a</first>", Transform(transformer.XSL))
        ' The transformer created with False still runs the first stylesheet, counting the two
        ' items.
        Assert.Equal("<n>2</n>", Transform(fixedTransformer.XSL))
    End Sub

    <Fact>
    Public Sub CompilesFromString()
        ' A stylesheet read from a reader is compiled under the given key and is marked as
        ' internal.
        Dim transformer As New FenraTraXSLTransformer("list", New StringReader(Stylesheet("<all><xsl:copy-of select=""//item[2]""/></all>")))
        Assert.True(transformer.isIntern)
        Assert.Equal("<all><item>b</item></all>", Transform(transformer.XSL))
        Assert.False(String.IsNullOrEmpty(FenraTraXSLTransformer.XSLProcessorName()))
    End Sub

    <Fact>
    Public Sub ReportsEmptyArgumentsAndStylesheetErrors()
        ' Argument checks throw a plain Exception whose message ends with the parameter name.
        Assert.EndsWith(" : aXSLFullPath is NULL or empty", Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer("", True)).Message)
        Assert.EndsWith(" : aXSLKey is NULL or empty", Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer("", New StringReader("<x/>"))).Message)
        Assert.EndsWith(" : aXSLStream is NULL", Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer("key", CType(Nothing, StringReader))).Message)
        ' A missing file is not wrapped; its FileNotFoundException reaches the caller.
        Assert.Throws(Of FileNotFoundException)(Function() New FenraTraXSLTransformer(Path.Combine(m_dir, "missing.xsl"), True))

        ' The compiler's messages become the message; the compiler's exception is kept inside.
        Dim broken As Exception = Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer("broken", New StringReader(Stylesheet("<xsl:value-of/>"))))
        Assert.False(String.IsNullOrEmpty(broken.Message))
        ' On a compile error the compiler's messages become the message, and the XsltException
        ' stays the inner exception.
        Assert.IsAssignableFrom(Of System.Xml.Xsl.XsltException)(broken.InnerException)
        ' The broken stylesheet's value-of has no select attribute, and the message names it.
        Assert.Contains("select", broken.Message)
        Dim notXml As Exception = Assert.Throws(Of Exception)(Function() New FenraTraXSLTransformer("notxml", New StringReader("<xsl:stylesheet")))
        ' Text that is not well-formed XML fails before compiling, with an XmlException inside.
        Assert.IsType(Of System.Xml.XmlException)(notXml.InnerException)
    End Sub

End Class
