''' <summary>
''' Builders shared by the log tests. They make field collections from alternating name and value
''' arguments, a fresh GUID-named folder under the temporary WelriVikTests directory on each call,
''' and the Message column of a LogManager's last errors.
''' </summary>
Friend Module Helpers
    ''' <summary>A field collection from name, value pairs.</summary>
    Function Fields(ParamArray nameValues() As String) As IFieldCollection
        Dim fc As IFieldCollection = New CFieldCollectionClass
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            fc.AddField(nameValues(i), nameValues(i + 1))
        Next
        Return fc
    End Function

    Function NewDir() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "WelriVikTests", Guid.NewGuid().ToString("N"))).FullName
    End Function

    Function ErrorMessages(log As LogManager) As String()
        Return CType(log.GetLastErrors(), IFieldCollectionTable).Select(Function(r) r.getItemByName2("Message")).ToArray()
    End Function
End Module
