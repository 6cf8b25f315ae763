Namespace My
Partial Friend Class MyApplication

    ''' <summary>
    ''' Handles failed assembly loads; the MyApplication constructor registers it on
    ''' AppDomain.AssemblyResolve.
    ''' </summary>
    Private Function LoadDLL(sender As Object, ByVal arg As ResolveEventArgs) As System.Reflection.Assembly
        If arg.Name.Contains("DDS") Then
            ' Loads the library from the embedded DDS_dll resource bytes instead of a file on
            ' disk.
            Return System.Reflection.Assembly.Load(My.Resources.Resources.DDS_dll)
        End If
        ' Returning Nothing lets any other unresolved assembly fail as usual.
        Return Nothing
    End Function

End Class
End Namespace
