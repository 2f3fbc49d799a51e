' A stand-in for the maker's Geral library: runs the SQL on the MariaDB server that the
' connection string names, through MySqlConnector.
Public Class AcessoDados
    Public Property ConectionString As String

    Public Function DataTable_Get(ByVal sSql As String) As DataTable
        Dim Tabela As New DataTable
        Using Conexao As New MySqlConnection(ConectionString)
            Using Adaptador As New MySqlDataAdapter(sSql, Conexao)
                Adaptador.Fill(Tabela)
            End Using
        End Using
        Return Tabela
    End Function
End Class
