''' <summary>The program file's folder, name and time, as VB6's App gave them.</summary>
Public Module App
    Public ReadOnly Property Path As String
        Get
            Return IO.Path.GetDirectoryName(GetType(App).Assembly.Location)
        End Get
    End Property

    Public ReadOnly Property EXEName As String
        Get
            Return IO.Path.GetFileNameWithoutExtension(GetType(App).Assembly.Location)
        End Get
    End Property

    Public ReadOnly Property UpdateDate As String
        Get
            Return Format(IO.File.GetLastWriteTime(GetType(App).Assembly.Location), "yyyy/MM/dd HH:mm:ss")
        End Get
    End Property
End Module
