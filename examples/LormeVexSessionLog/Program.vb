' Starts the session log of 003_LormeVex, which nothing in the suite starts, and writes a few
' messages through log4net. The configuration is log4net.config in the root folder
' (fenraTraRootDir, else the program's folder, where the build copies config/log4net.config).
Imports LormeVex

Module Program
    Sub Main()
        Dim log As IXPlmLog = CXPlmLogFactory.GetLog()
        Dim caller As String = log.GetLogCaller(Reflection.MethodBase.GetCurrentMethod())

        log.WriteMethodStart(caller)
        log.WriteMessage(caller, log.Levels.Info, "Session log started")
        Dim doc As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocumentClass
        doc.ParameterList.FieldCollection.AddField("PartNumber", "P-100")
        log.WriteMessage(caller, log.Levels.Warn, "A document at the data file level", , , doc)
        log.WriteMethodEndSuccess(caller)

        Dim written As Boolean = False
        For Each appender In log4net.LogManager.GetRepository().GetAppenders().OfType(Of log4net.Appender.FileAppender)()
            Console.WriteLine("Log written to " & appender.File)
            written = True
        Next
        If Not written Then Console.WriteLine("No log written; see " & CXPlmLogInitializationError.FileName)
    End Sub
End Module
