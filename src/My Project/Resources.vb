Namespace My.Resources
    ''' <summary>
    ''' The program's own resources, read from the files embedded in the assembly.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property icon As Icon
            Get
                Return New Icon(GetType(Resources).Assembly.GetManifestResourceStream("CalnoLor.icon.ico"))
            End Get
        End Property
    End Module
End Namespace
