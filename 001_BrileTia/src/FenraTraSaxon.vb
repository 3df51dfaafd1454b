' Runs one Saxon XSLT transformation: Init compiles a stylesheet read from a fixed path, applies
' it to a fixed XML source file and serializes the result to a fixed output file.
#Region "Import(s)"
Imports System.IO
Imports Saxon.Api
#End Region

#Region "Namespace(s)"
#End Region

#Region "Module(s)"
Module FenraTraSaxon
#Region "Dim(s)"
    Private m_pProcessor As Processor
    Private m_pXsltCompiler As XsltCompiler
#End Region

#Region "Function(s)"
    Function Init() As Boolean
        Using fInput As StreamReader = New StreamReader("C:\test.xsl")
            Using pSourceIn As FileStream = New FileStream("C:\test.xml", FileMode.Open)
                Dim pSerializer As Serializer = New Serializer()
                m_pProcessor = New Processor()
                m_pXsltCompiler = m_pProcessor.NewXsltCompiler()
                Dim pXslt As XsltTransformer = m_pXsltCompiler.Compile(fInput).Load()
                ' The URI given with the input stream becomes the source document's base URI,
                ' which is used to resolve relative references in it.
                pXslt.SetInputStream(pSourceIn, New Uri("http://www.vendor.example"))
                pSerializer.SetOutputFile("C:\out.xml")
                pXslt.Run(pSerializer)
                Return True
            End Using
        End Using
    End Function
#End Region

#Region "Sub(s)"
    Sub Test()

    End Sub
#End Region
End Module
#End Region

#Region "Namespace(s)"
#End Region
