<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The macros of the script engine, run by its ProgId through the connector as the suite runs them,
''' with a configuration root of their own (properties and config/xml/XPlmArasSolidEdgeTransaction.xml).
''' </summary>
Public Class ScriptEngineTests
    ''' <summary>
    ''' ProgId handed to every RunMacro and RunMacro2 call in this class, so every macro here runs
    ''' on the same engine.
    ''' </summary>
    Private Const ProgId As String = "PrireFen.CScriptEngine"
    ''' <summary>
    ''' Initialized once for the class, so the work in CreateRoot happens a single time: the
    ''' temporary root, the environment variable and the loaded configuration. The tests depend on
    ''' those effects, not on the stored path.
    ''' </summary>
    Private Shared ReadOnly s_root As String = CreateRoot()
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own utilities object.
    ''' The configuration was already read once in CreateRoot.
    ''' </summary>
    Private ReadOnly m_utilities As IXPlmUtilities = New CXPlmUtilitiesClass()

    ''' <summary>
    ''' Builds the configuration root the macros read. It walks up from the test binaries to the
    ''' source tree, copies the transaction file into a fresh temporary folder, adds a small plm.xml
    ''' and points fenraTraRootDir at that folder. It then has the utilities read the configuration
    ''' from there.
    ''' </summary>
    Private Shared Function CreateRoot() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' The walk has no stop at the drive root. If no ancestor holds the file, dir.Parent
        ' becomes Nothing and the next dir.FullName throws NullReferenceException.
        Do Until File.Exists(Path.Combine(dir.FullName, "config", "xml", "XPlmArasSolidEdgeTransaction.xml"))
            dir = dir.Parent
        Loop
        ' The N format gives 32 hex digits with no hyphens. Each run therefore gets its own
        ' folder, and earlier runs leave nothing behind that this one reads.
        Dim root As String = Path.Combine(Path.GetTempPath(), "PrireFen.Tests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "xml"))
        File.Copy(Path.Combine(dir.FullName, "config", "xml", "XPlmArasSolidEdgeTransaction.xml"), Path.Combine(root, "xml", "XPlmArasSolidEdgeTransaction.xml"))
        ' The three properties are the folders the expected paths start with: LocalWorkDir for
        ' ordinary items, StandardPartCheckoutDir when is_standard=1 and TemplateCheckoutDir when
        ' is_template=1.
        File.WriteAllText(Path.Combine(root, "xml", "plm.xml"),
            "<Properties><Property Name=""LocalWorkDir"">C:\work\</Property>" &
            "<Property Name=""StandardPartCheckoutDir"">C:\std\</Property>" &
            "<Property Name=""TemplateCheckoutDir"">C:\templates\</Property></Properties>")
        ' Set before ReadXmlConfigurationFiles so that the read which follows can find this root.
        ' The variable is process-wide, so every test in the process sees the same root.
        Environment.SetEnvironmentVariable("fenraTraRootDir", root)
        ' A new utilities object is needed because a Shared function cannot reach the instance
        ' field m_utilities.
        Dim utilities As IXPlmUtilities = New CXPlmUtilitiesClass()
        utilities.ReadXmlConfigurationFiles()
        Return root
    End Function

    ''' <summary>
    ''' Each argument is name=value, split on '='. Only the first two parts are used, so a value
    ''' containing '=' is cut at its first '='. An argument with no '=' throws
    ''' IndexOutOfRangeException. With no arguments the parameter list is left empty.
    ''' </summary>
    Private Shared Function Document(ParamArray fields As String()) As IXPlmDocument
        Dim doc As IXPlmDocument = New CXPlmDocumentClass()
        For Each f As String In fields
            Dim parts As String() = f.Split("="c)
            doc.ParameterList.FieldCollection.AddField(parts(0), parts(1))
        Next
        Return doc
    End Function

    ''' <summary>
    ''' Runs the macro inside a MsgBoxWatcher and waits 300 ms before taking the recorded box texts,
    ''' still inside the Using block. It returns pInput because the tests read the macro's results
    ''' from the input document; pOutput only carries the RETURN structure.
    ''' </summary>
    Private Function RunMacro2(method As String, pInput As IXPlmDocument, pOutput As IXPlmDocument, ByRef boxes As List(Of String)) As IXPlmDocument
        Using watcher As New MsgBoxWatcher()
            m_utilities.RunMacro2(ProgId, method, pInput, pOutput)
            Thread.Sleep(300)
            boxes = watcher.Texts
        End Using
        Return pInput
    End Function

    ''' <summary>
    ''' Runs updateFileName on a document built from the fields and reads ModelFullName back from
    ''' that input document. The boxes are collected but ignored.
    ''' </summary>
    Private Function ModelFullName(ParamArray fields As String()) As String
        Dim boxes As List(Of String) = Nothing
        Dim doc As IXPlmDocument = RunMacro2("updateFileName", Document(fields), New CXPlmDocumentClass(), boxes)
        Return doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
    End Function

    <Fact>
    Public Sub UpdateFileName_BuildsTheCheckoutPath()
        ' The ordinary item is expected in the work folder plus cax_rel_checkout_path, with
        ' _1001_A (keyed_name, major_rev) added to the name. With is_standard or is_template only
        ' the folder changes, and the plain bracket.par is kept.
        Dim item As String() = {"external_id=C:\vault\bracket.par", "cax_fil_old_name=old:bracket.par", "cax_rel_checkout_path=\parts", "keyed_name=1001", "major_rev=A"}
        Assert.Equal("C:\work\parts\old_bracket_1001_A.par", ModelFullName(item))
        ' Concat returns a new array, so item is left unchanged and each call adds exactly one
        ' flag.
        Assert.Equal("C:\std\parts\bracket.par", ModelFullName(item.Concat({"is_standard=1"}).ToArray()))
        Assert.Equal("C:\templates\parts\bracket.par", ModelFullName(item.Concat({"is_template=1"}).ToArray()))
    End Sub

    <Fact>
    Public Sub UpdateFileName_KeepsTheNameWhenTheSessionTurnsRenamingOff()
        Dim doc As IXPlmDocument = Document("external_id=C:\vault\bracket.par", "cax_fil_old_name=bracket.par", "keyed_name=1001", "major_rev=A")
        ' A SessionParameter structure with renameValue 0 is expected to stop the
        ' _keyed_name_major_rev suffix. This document has no cax_rel_checkout_path, so the name
        ' lands directly in the work folder.
        Dim session As IStructure = New CStructureClass()
        session.Name = "SessionParameter"
        session.FieldCollection.AddField("renameValue", "0")
        doc.ParameterList.StructureCollection.Add(session)
        Dim boxes As List(Of String) = Nothing
        RunMacro2("updateFileName", doc, New CXPlmDocumentClass(), boxes)
        Assert.Equal("C:\work\bracket.par", doc.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
    End Sub

    <Fact>
    Public Sub UpdateFileNameOnSave_AddsTheNewNames_AlsoThroughRunMacro()
        Dim boxes As List(Of String) = Nothing
        ' Worked example: ModelFullName bracket.par in the work folder, keyed_name 1001 and
        ' major_rev B give NewModelFullName bracket_1001_B.par in the same folder. NewModelName is
        ' that file name without the folder.
        Dim doc As IXPlmDocument = RunMacro2("updateFileNameOnSave", Document("ModelFullName=C:\work\bracket.par", "cax_fil_old_name=C:\old\bracket.par", "keyed_name=1001", "major_rev=B"), New CXPlmDocumentClass(), boxes)
        Assert.Equal("C:\work\bracket_1001_B.par", doc.ParameterList.FieldCollection.getItemByName2("NewModelFullName"))
        Assert.Equal("bracket_1001_B.par", doc.ParameterList.FieldCollection.getItemByName2("NewModelName"))

        ' RunMacro hands parameter lists; the macro works on them as its documents' lists.
        Dim pInput As IParameterList = Document("ModelFullName=C:\work\bracket.par", "cax_fil_old_name=bracket.par", "keyed_name=1001", "major_rev=C").ParameterList
        Dim pOutput As IParameterList = New CParameterListClass()
        m_utilities.RunMacro(ProgId, "updateFileNameOnSave", pInput, pOutput)
        ' cax_fil_old_name here has no folder, yet the result is still placed in ModelFullName's
        ' folder, with the suffix built from major_rev C.
        Assert.Equal("C:\work\bracket_1001_C.par", pInput.FieldCollection.getItemByName2("NewModelFullName"))
    End Sub

    <Fact>
    Public Sub TestMacros_ShowTheirMessageAndSetTheReturn()
        Dim boxes As List(Of String) = Nothing
        ' testSuccess is expected to show exactly one box, whose text is its own method name.
        RunMacro2("testSuccess", Document(), New CXPlmDocumentClass(), boxes)
        Assert.Equal({"testSuccess"}, boxes)

        ' Each row gives the macro name, the expected RETURN TYPE and the expected RETURN MESSAGE.
        For Each test As String() In {New String() {"testAbort", "A", "Abort Message"}, New String() {"testError", "E", "Error Message"}}
            Dim pOutput As IXPlmDocument = New CXPlmDocumentClass()
            ' The RETURN structure and its empty TYPE and MESSAGE fields are placed in pOutput
            ' before the call. The same fields are then read back from pOutput after it.
            Dim ret As IStructure = New CStructureClass()
            ret.Name = "RETURN"
            ret.FieldCollection.AddField("TYPE", "")
            ret.FieldCollection.AddField("MESSAGE", "")
            pOutput.ParameterList.StructureCollection.Add(ret)
            ' boxes is passed ByRef, so each call replaces it with the list from that call's own
            ' watcher. Boxes from the earlier run do not carry over.
            RunMacro2(test(0), Document(), pOutput, boxes)
            Assert.Equal({test(0)}, boxes)
            Assert.Equal(test(1), pOutput.ParameterList.getFieldFromStructureCollection("TYPE", "RETURN").StringValue)
            Assert.Equal(test(2), pOutput.ParameterList.getFieldFromStructureCollection("MESSAGE", "RETURN").StringValue)
        Next
    End Sub

    <Fact>
    Public Sub TestComLog_SaysWhenLoggingIsNotEnabled()
        Dim boxes As List(Of String) = Nothing
        ' A field is passed so that the macro gets a non-empty input. The only box expected is the
        ' notice that logging is not enabled.
        RunMacro2("TestComLog", Document("A=1"), New CXPlmDocumentClass(), boxes)
        Assert.Equal({"WelriVik is not Enabled"}, boxes)
    End Sub
End Class
