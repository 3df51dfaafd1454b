''' <summary>
''' Shows the format utilities as a script uses them (created by ProgId, called late-bound) and the
''' XSLT transformer compiling a stylesheet file and transforming a document.
''' </summary>
Module Program

    Sub Main()
        ' The class is found by its ProgId among the assemblies of the program's folder.
        Dim utilities As Object = CreateObject("BrileTia.CXPlmFormatUtilities")
        Dim samples As String(,) = {
            {"part-4711", "ToUpper|Prefix,DOC_|Replace,-,_"},
            {"24.12.2024", "SetLanguages,de-DE,en-US|DateAddDays,7,yyyy-MM-dd"},
            {"/work/parts/bracket.par", "FileGetFileNameWithoutExtension|PadLeft,10,0"},
            {"a,b|c", "Replace,\,,;|Replace,\|,\\"},
            {"42", "NumberFormat,D5|Postfix,\,-"}}
        For i As Integer = 0 To samples.GetUpperBound(0)
            Console.WriteLine("{0}  {1}  ->  {2}", samples(i, 0), samples(i, 1), utilities.InvokeConvert(samples(i, 0), samples(i, 1)))
        Next

        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim transformer As New FenraTraXSLTransformer(Path.Combine(folder, "parts.xsl"), True)
        Console.WriteLine()
        Console.WriteLine(FenraTraXSLTransformer.XSLProcessorName() & " " & FenraTraXSLTransformer.XSLProcessorVersion())
        Dim output As String = Path.Combine(Path.GetTempPath(), "BrileTiaFormat.xml")
        Using input As New FileStream(Path.Combine(folder, "parts.xml"), FileMode.Open, FileAccess.Read)
            Dim xslt As XsltTransformer = transformer.XSL
            xslt.SetInputStream(input, New Uri(folder))
            Dim serializer As New Serializer()
            serializer.SetOutputFile(output)
            xslt.Run(serializer)
        End Using
        Console.WriteLine(File.ReadAllText(output))
    End Sub

End Module
