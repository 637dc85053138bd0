Namespace My
    ''' <summary>
    ''' My.Application for an add-in: Excel, not the add-in, owns the process's entry assembly, so
    ''' Info describes this assembly.
    ''' </summary>
    <HideModuleName()>
    Friend Module MyAddInApplication
        Friend ReadOnly Property Application As New MyApplication
    End Module

    Friend Class MyApplication
        Public ReadOnly Property Info As New ApplicationServices.AssemblyInfo(GetType(MyApplication).Assembly)
    End Class
End Namespace
