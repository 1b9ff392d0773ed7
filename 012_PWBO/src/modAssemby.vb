''' <summary>
''' Creates an object from a plug-in assembly whose location is kept in the registry under the given
''' subkey of the application's root key. LoadObject reads the PATH value, replaces the
''' $(PACTwarePath) placeholder with the install path, and reads OBJECT as an optional type name.
''' Without a type name it creates the first type, in GetTypes order, that implements the interface
''' named by objecttype; with one it creates AssemblyName.TypeName. A missing file, a load error or
''' a missing type is reported through ShowMessage and the function returns Nothing.
''' </summary>
Module modAssemby
    Public Function LoadObject(ByVal registrypath As String, ByVal objecttype As String) As Object
        Dim pathname, objecttypename As String
        Dim obj As Object = Nothing
        Dim asm As Reflection.Assembly
        Dim type As Type
        Dim resulttype As Type

        pathname = PWUtil3.clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, REG_PACTWARE, registrypath, "PATH", "")
        pathname = Replace(pathname, "$(PACTwarePath)", PACTware.Path)

        objecttypename = PWUtil3.clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, REG_PACTWARE, registrypath, "OBJECT", "")

        If pathname = "" Or Not PWUtil3.clsFile.FileExist(pathname) Then
            ShowMessage(ERR_OBJ_NOT_FOUND, , , registrypath & "|" & pathname)
            Exit Function
        End If

        Try
            asm = Reflection.Assembly.LoadFrom(pathname)
        Catch ex As Exception

            ShowMessage(ERR_OBJ_LOAD, , , registrypath & "|" & pathname & "|" & ex.Message)
            Exit Function
        End Try

        Dim ret As Object = Nothing

        'no object name given
        If objecttypename = "" Then

            'check for every type in the first installed DLL
            For Each type In asm.GetTypes()

                Try
                    ' GetInterface matches objecttype by interface name; a type that throws here
                    ' or in CreateInstance is skipped, so the search goes on with the next type.
                    resulttype = type.GetInterface(objecttype)

                    If resulttype IsNot Nothing Then
                        ret = asm.CreateInstance(type.FullName)
                    End If
                Catch ex As Exception

                End Try


                If ret IsNot Nothing Then
                    Exit For
                End If

            Next

            If ret Is Nothing Then
                ShowMessage(ERR_OBJ_LOAD, , , registrypath & "|" & pathname & "|" & "NO PWBO object available in DLL")
                Exit Function
            End If

        Else

            Try

                ' The type is looked up in the namespace equal to the assembly's simple name, e.g.
                ' assembly Foo with OBJECT value Bar gives Foo.Bar; CreateInstance returns Nothing
                ' when no such type exists.
                ret = asm.CreateInstance(asm.GetName().Name & "." & objecttypename)

                If ret Is Nothing Then
                    ShowMessage(ERR_OBJ_LOAD, , , registrypath & "|" & pathname & "|" & "Object <" & asm.GetName().Name & "." & objecttypename & "> not in DLL")
                    Exit Function
                End If

            Catch ex As Exception
                ShowMessage(ERR_OBJ_LOAD, , , registrypath & "|" & pathname & "|" & ex.Message)
                Exit Function
            End Try

        End If

        obj = ret
        Return obj
    End Function

End Module
