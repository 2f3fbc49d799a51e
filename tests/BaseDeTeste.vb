''' <summary>
''' Makes a database of its own from src/schema.sql on the server that MAPAS_CONEXAO names,
''' inserts the rows that the tests count on, and points mySession at it.
''' </summary>
Public Class BaseDeTeste
    Implements IDisposable

    ''' <summary>
    ''' Holds the server connection string as given, without a database, so creating and dropping
    ''' mapas_testes runs outside the database being replaced.
    ''' </summary>
    Private ReadOnly Servidor As String = Environment.GetEnvironmentVariable("MAPAS_CONEXAO")
    Private ReadOnly Conexao As MySqlConnection

    Public Sub New()
        ' Dropping first lets a database left by a run that never reached Dispose be rebuilt
        ' instead of making CREATE fail.
        Executar(Servidor, "DROP DATABASE IF EXISTS mapas_testes; CREATE DATABASE mapas_testes")
        ' The builder keeps every server setting and changes only the database, so the session and
        ' this class's connection both point at mapas_testes.
        Dim Construtor As New MySqlConnectionStringBuilder(Servidor) With {.Database = "mapas_testes"}
        mySession.ConnectionString = Construtor.ConnectionString
        Conexao = New MySqlConnection(Construtor.ConnectionString)
        Conexao.Open()
        ' schema.sql is read from the working directory and sent whole as one command.
        Call New MySqlCommand(IO.File.ReadAllText("schema.sql"), Conexao).ExecuteNonQuery()

        ' Salespeople go in out of code order, so the code order the tests expect has to come from
        ' the reports, not from insertion order.
        Inserir("Vendedor", "V2", "Bruno")
        Inserir("Vendedor", "V1", "Ana")
        ' The quotes in this code and in Ilha d'Madeira let the range tests use bounds that
        ' contain an apostrophe.
        Inserir("Vendedor", "V1'A", "Dora")
        Inserir("Paises", "PT", "Portugal")
        Inserir("Paises", "ES", "Espanha")
        Inserir("Paises", "MD", "Ilha d'Madeira")
        Inserir("Empresa", "Talvadex")
        Inserir("Clientes", "C1", "Um", "PT")
        Inserir("Clientes", "C2", "Dois", "ES")
        ' XX has no PAISES row.
        Inserir("Clientes", "C3", "Tres", "XX")
        Inserir("Clientes", "C4", "Quatro", "MD")
        ' The last value is the unit cost the tests multiply by quantity: 6 units of A1 give 6 ×
        ' 2.4 = 14.4; A9 (-1) and the unlisted ZZ never count.
        Inserir("Artigos", "A1", 0, 2.4D)
        Inserir("Artigos", "A2", 0, 10D)
        Inserir("Artigos", "A9", -1, 1D)

        ' Um: month 3 and an earlier month in each of the four years, and sales outside them.
        Documento(1, #3/5/2026#, "V1", "C1", 2, {"A1", 5, 100})
        ' The January sale counts only in the accumulated total: 100 + 20 = 120 for 2026.
        Documento(2, #1/10/2026#, "V1", "C1", 2, {"A1", 1, 20})
        Documento(3, #3/5/2025#, "V1", "C1", 2, {"A1", 1, 30})
        Documento(4, #2/5/2025#, "V1", "C1", 2, {"A1", 1, 4})
        Documento(5, #3/5/2024#, "V1", "C1", 2, {"A1", 1, 50})
        Documento(6, #1/5/2024#, "V1", "C1", 2, {"A1", 1, 6})
        Documento(7, #3/5/2023#, "V1", "C1", 2, {"A1", 1, 70})
        Documento(8, #1/5/2023#, "V1", "C1", 2, {"A1", 1, 8})
        ' 2022 lies outside the four year columns, so these 9000 show up nowhere.
        Documento(9, #3/5/2022#, "V1", "C1", 2, {"A1", 1, 9000})
        For iAno = 2023 To 2026
            ' April lies after month 3, so these 1000s stay out of both the month and the
            ' accumulated totals.
            Documento(iAno * 10, New Date(iAno, 4, 1), "V1", "C1", 2, {"A1", 50, 1000})
            ' Dois: each tpfstc, and Tres: a country missing from PAISES, and articles cancelled
            ' or missing from ARTIGOS, in month 3 of each year.
            Documento(iAno * 10 + 1, New Date(iAno, 3, 6), "V1", "C2", 2, {"A2", 1, 100})
            ' tpfstc 1 and 3 subtract: 100 − 10 − 1 = 89.
            Documento(iAno * 10 + 2, New Date(iAno, 3, 7), "V1", "C2", 1, {"A2", 1, 10})
            Documento(iAno * 10 + 3, New Date(iAno, 3, 8), "V1", "C2", 3, {"A2", 1, 1})
            Documento(iAno * 10 + 4, New Date(iAno, 3, 10), "V1", "C3", 2, {"A1", 1, 40}, {"A9", 1, 1000}, {"ZZ", 1, 2000})
        Next
        ' Quatro: sales from two salespeople in iAno only.
        Documento(11, #3/11/2026#, "V1'A", "C4", 2, {"A1", 1, 5})
        ' Quatro buys only in 2026, from two salespeople: 5 + 1000.
        Documento(12, #3/9/2026#, "V2", "C4", 2, {"A2", 2, 1000})
    End Sub

    ''' <summary>
    ''' Each Linhas entry holds article, quantity and value, and becomes one DOCGCLIN row.
    ''' </summary>
    Private Sub Documento(ByVal iNum As Integer, ByVal dData As Date, ByVal sVend As String, ByVal sCli As String,
                          ByVal iTpfstc As Integer, ByVal ParamArray Linhas As Object()())
        ' The year comes from the date, so the header and its lines share the key FT, year, A,
        ' number.
        Inserir("DOCGCCAB", "FT", dData.Year, "A", iNum, dData, sVend, sCli, 2, iTpfstc, 4, 1, 1)
        For Each Linha In Linhas
            Inserir("DOCGCLIN", "FT", dData.Year, "A", iNum, Linha(0), Linha(1), Linha(2))
        Next
    End Sub

    Private Sub Inserir(ByVal sTabela As String, ByVal ParamArray Valores As Object())
        ' VALUES takes the values by position, so each call must follow the column order in
        ' schema.sql; values go in as parameters, so the apostrophes need no escaping.
        Dim Comando As New MySqlCommand("INSERT INTO " & sTabela & " VALUES (" &
            String.Join(",", Valores.Select(Function(v, i) "@p" & i)) & ")", Conexao)
        For i = 0 To Valores.Length - 1
            Comando.Parameters.AddWithValue("@p" & i, Valores(i))
        Next
        Comando.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Opens its own connection, because the server string names no database.
    ''' </summary>
    Private Shared Sub Executar(ByVal sConexao As String, ByVal sSql As String)
        Using Ligacao As New MySqlConnection(sConexao)
            Ligacao.Open()
            Call New MySqlCommand(sSql, Ligacao).ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes the test connection before the database it uses is dropped.
        Conexao.Dispose()
        Executar(Servidor, "DROP DATABASE mapas_testes")
    End Sub
End Class
