''' <summary>
''' Runs one function of Cl_Dados, named on the command line, on the database that MAPAS_CONEXAO
''' names, and prints the table it returns: the column names, then a line a row.
''' </summary>
Module Exemplo
    Sub Main(ByVal args As String())
        mySession.ConnectionString = Environment.GetEnvironmentVariable("MAPAS_CONEXAO")
        Dim Dados As New Cl_Dados
        Dim Tabela As DataTable
        Select Case args(0)
            Case "vendedores" : Tabela = Dados.ListaVendedores()
            Case "paises" : Tabela = Dados.ListaPaises()
            Case "empresa" : Tabela = Dados.LerEmpresa()
            Case "vendedor" : Tabela = Dados.Ler_Por_Vendedor(CShort(args(1)), CShort(args(2)), args(3), args(4))
            Case "pais" : Tabela = Dados.Ler_Por_Pais(CShort(args(1)), CShort(args(2)), args(3), args(4))
            Case Else
                Console.Error.WriteLine("uso: vendedores | paises | empresa | vendedor ANO MES PRIMEIRO ULTIMO | pais ANO MES PRIMEIRO ULTIMO")
                Environment.Exit(2)
                Return
        End Select
        Console.WriteLine(String.Join(vbTab, Tabela.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each Linha As DataRow In Tabela.Rows
            Console.WriteLine(String.Join(vbTab, Linha.ItemArray.Select(Function(v) If(IsDBNull(v), "NULL", v.ToString()))))
        Next
    End Sub
End Module
