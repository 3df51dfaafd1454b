''' <summary>
''' Resolves COM registrations under HKEY_CLASSES_ROOT: a ProgID is mapped to its CLSID, and a CLSID
''' is mapped to the file path of its in-process server. Both lookups go through one registry
''' reader. That reader returns an empty string when the key is missing or reading fails, and
''' Nothing when the key exists but has no such value. Errors are reported only by writing the
''' exception text to the debug log.
''' </summary>
Module MUtilities

    Public Function GetDLLPathFromClassID(classID As String) As String
        Dim addinKeyPath As String = "CLSID\" & classID & "\InProcServer32\"
        Dim dllpath As String = GetDefaultRegistryValue(Microsoft.Win32.Registry.ClassesRoot, addinKeyPath, "")
        ' A default value of mscoree.dll means the .NET runtime hosts the class, so the assembly
        ' path is read from the CodeBase value instead.
        If dllpath IsNot Nothing AndAlso dllpath.Equals("mscoree.dll") Then
            dllpath = GetDefaultRegistryValue(Microsoft.Win32.Registry.ClassesRoot, addinKeyPath, "CodeBase")
            If dllpath IsNot Nothing AndAlso dllpath.StartsWith("file:///") Then
                dllpath = dllpath.Replace("file:///", "")
                dllpath = dllpath.Replace("/", "\")
            End If
        End If
        Return dllpath
    End Function

    Public Function GetClassIDFromProgID(progID As String) As String
        Dim addinKeyPath As String = progID & "\CLSID\"
        Return GetDefaultRegistryValue(Microsoft.Win32.Registry.ClassesRoot, addinKeyPath, "")
    End Function

    Private Function GetDefaultRegistryValue(rootKey As Microsoft.Win32.RegistryKey,
                                            regPath As String,
                                            Optional ByVal searchValueName As String = "") As String
        Try
            Dim classesRootKeyPermission As New System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Read, "HKEY_CLASSES_ROOT\" & regPath)
            ' If the permission check throws, the exception is caught below and the lookup yields
            ' "".
            classesRootKeyPermission.Demand()
            Using regKey As Microsoft.Win32.RegistryKey = rootKey.OpenSubKey(regPath)
                If regKey IsNot Nothing Then
                    ' A value that is not a string makes DirectCast throw, which is also caught
                    ' and returns "".
                    Return DirectCast(regKey.GetValue(searchValueName), String)
                End If
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Public Sub errorhandler(exception As Exception)
        WriteDebugLog("Error", exception.ToString, "ERRORHANDLER")
    End Sub

End Module
