' A stand-in for the maker's Geral library: the program's one session, whose connection string
' the program's start sets.
Namespace tabelas
    Public Module mySession
        Public Property ConnectionString As String
    End Module
End Namespace
