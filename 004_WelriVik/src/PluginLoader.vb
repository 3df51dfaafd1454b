' Loads a logger plugin from an assembly file. It reads the assembly identity from the file, loads
' that assembly by name, then returns a new instance of the first concrete type that implements
' ILog, or Nothing if no type qualifies. A failure at each stage is rethrown, wrapped with its own
' code.
Imports System.Reflection

Friend Class PluginLoader
    Public Shared Function Load(dllFile As String) As ILog
        Dim pluginAssemblyName As AssemblyName = Nothing
        Try
            pluginAssemblyName = AssemblyName.GetAssemblyName(dllFile)
        Catch ex As Exception
            Throw New Exception("Plugin code: 0x0001", ex)
        End Try

        Dim pluginAssembly As Assembly = Nothing
        Try
            pluginAssembly = Assembly.Load(pluginAssemblyName)
        Catch ex As Exception
            Throw New Exception("Plugin code: 0x0002", ex)
        End Try

        Dim baseType As Type = GetType(ILog)

        For Each assType As Type In pluginAssembly.GetTypes()
            If (assType.IsInterface Or assType.IsAbstract) Then
                Continue For
            End If

            Try
                ' GetInterface matches on the full interface name, and CreateInstance needs a
                ' public parameterless constructor on the type it finds.
                Dim logInterface As Object = assType.GetInterface(baseType.FullName)
                If (logInterface IsNot Nothing) Then
                    Return DirectCast(Activator.CreateInstance(assType), ILog)
                End If
            Catch ex As Exception
                Throw New Exception("Plugin code: 0x0003", ex)
            End Try
        Next

        Return Nothing
    End Function
End Class
