Imports System.Reflection

''' <summary>
''' Lets a host that loads LormeVex from another folder find log4net and the suite's libraries
''' beside LormeVex.dll.
''' </summary>
Friend NotInheritable Class CXPlmLog4netResolveHandler
    Private Shared _subscribed As Boolean = False

    Friend Shared Sub subscribeAssemblyResolveEventHandler()
        If _subscribed Then Return
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf resolveAssembly
        _subscribed = True
    End Sub

    Private Shared Function resolveAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
        Dim lFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(CXPlmLog4netResolveHandler).Assembly.Location),
                                              New AssemblyName(args.Name).Name & ".dll")
        If IO.File.Exists(lFile) Then Return Assembly.LoadFrom(lFile)
        Return Nothing
    End Function
End Class
