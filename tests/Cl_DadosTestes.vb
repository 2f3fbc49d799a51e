''' <summary>
''' Checks each Cl_Dados function against the rows BaseDeTeste inserts, with xUnit's IClassFixture
''' sharing one database across the class's tests. Coluna pulls a column as an array in row order,
''' so the asserts check ordering too, and Linha requires exactly one row per client. Relatorios
''' runs both reports for month 3 of 2026 with empty bounds, and Anos reads the asked year and the
''' three before it, so each rule is checked in all four years against sums worked out from the
''' fixture's documents.
''' </summary>
Public Class Cl_DadosTestes
    Implements IClassFixture(Of BaseDeTeste)

    Private ReadOnly Dados As New Cl_Dados

    Private Shared Function Coluna(ByVal Tabela As DataTable, ByVal sColuna As String) As Object()
        Return Tabela.Rows.Cast(Of DataRow).Select(Function(r) r(sColuna)).ToArray()
    End Function

    Private Shared Function Linha(ByVal Tabela As DataTable, ByVal sCliente As String) As DataRow
        ' Single throws if a client has no row or has several.
        Return Tabela.Select("Cliente = '" & sCliente & "'").Single()
    End Function

    ' One test for each function of Cl_Dados.

    <Fact>
    Public Sub ListaVendedores_DevolveCodigoENomePorCodigo()
        Dim Tabela = Dados.ListaVendedores()
        Assert.Equal({"Código", "Nome"}, Tabela.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' V2 was inserted first, so this order comes from the query.
        Assert.Equal({"V1", "V1'A", "V2"}, Coluna(Tabela, "Código"))
        Assert.Equal({"Ana", "Dora", "Bruno"}, Coluna(Tabela, "Nome"))
    End Sub

    <Fact>
    Public Sub ListaPaises_DevolveCodigoENomePorCodigo()
        Dim Tabela = Dados.ListaPaises()
        Assert.Equal({"ES", "MD", "PT"}, Coluna(Tabela, "Código"))
        Assert.Equal({"Espanha", "Ilha d'Madeira", "Portugal"}, Coluna(Tabela, "Nome"))
    End Sub

    <Fact>
    Public Sub LerEmpresa_DevolveAEmpresa()
        Assert.Equal({"Talvadex"}, Coluna(Dados.LerEmpresa(), "Nome"))
    End Sub

    <Fact>
    Public Sub Ler_Por_Vendedor_DevolveUmaLinhaPorVendedorECliente()
        Dim Tabela = Dados.Ler_Por_Vendedor(2026, 3, "", "")
        ' There is one row for each salesperson and client pair, ordered by salesperson name, then
        ' client name.
        Assert.Equal({"Ana", "Ana", "Ana", "Bruno", "Dora"}, Coluna(Tabela, "Vendedor"))
        Assert.Equal({"Dois", "Tres", "Um", "Quatro", "Quatro"}, Coluna(Tabela, "Cliente"))
        Assert.Equal(120D, CDec(Linha(Tabela, "Um")("VendasAc")))
    End Sub

    <Fact>
    Public Sub Ler_Por_Pais_DevolveUmaLinhaPorCliente()
        Dim Tabela = Dados.Ler_Por_Pais(2026, 3, "", "")
        ' The expected order puts Tres first, whose country is null, then goes by country name.
        Assert.Equal({"Tres", "Dois", "Quatro", "Um"}, Coluna(Tabela, "Cliente"))
        Assert.Equal(100D, CDec(Linha(Tabela, "Um")("VendasM")))
    End Sub

    ' The rules that both reports rest on, in each of the four year columns.

    Private Shared Function Anos(ByVal Linha As DataRow, ByVal sColuna As String) As Object()
        ' The suffixes map to the years in turn: for Um, VendasM gives 100, 30, 50, 70 for 2026
        ' back to 2023.
        Return {"", "_1", "_2", "_3"}.Select(Function(s) Linha(sColuna & s)).ToArray()
    End Function

    Private Function Relatorios() As DataTable()
        Return {Dados.Ler_Por_Vendedor(2026, 3, "", ""), Dados.Ler_Por_Pais(2026, 3, "", "")}
    End Function

    <Fact>
    Public Sub Tpfstc2Soma_1E3Subtraem()
        For Each Tabela In Relatorios()
            Dim Dois = Linha(Tabela, "Dois")
            Assert.Equal({89D, 89D, 89D, 89D}, Anos(Dois, "VendasM"))
            Assert.Equal({89D, 89D, 89D, 89D}, Anos(Dois, "VendasAc"))
            ' Each A2 unit costs 10, so 10 − 10 − 10 = −10.
            Assert.Equal({-10D, -10D, -10D, -10D}, Anos(Dois, "PC"))
        Next
    End Sub

    <Fact>
    Public Sub ArtigoAnuladoOuEmFaltaFicaDeFora()
        For Each Tabela In Relatorios()
            Dim Tres = Linha(Tabela, "Tres")
            Assert.Equal({40D, 40D, 40D, 40D}, Anos(Tres, "VendasM"))
            Assert.Equal({40D, 40D, 40D, 40D}, Anos(Tres, "VendasAc"))
            Assert.Equal({2.4D, 2.4D, 2.4D, 2.4D}, Anos(Tres, "PC"))
        Next
    End Sub

    <Fact>
    Public Sub MesEAcumuladoEmCadaAno()
        For Each Tabela In Relatorios()
            Dim Um = Linha(Tabela, "Um")
            ' The accumulated totals add the earlier months: 30 + 4, 50 + 6, 70 + 8.
            Assert.Equal({100D, 30D, 50D, 70D}, Anos(Um, "VendasM"))
            Assert.Equal({120D, 34D, 56D, 78D}, Anos(Um, "VendasAc"))
        Next
    End Sub

    <Fact>
    Public Sub CustoEQuantidadeVezesPcmpsiva()
        For Each Tabela In Relatorios()
            ' PC is accumulated: 2026 has 5 + 1 units × 2.4 = 14.4, and each other year has 1 + 1
            ' = 2 units, giving 4.8.
            Assert.Equal({14.4D, 4.8D, 4.8D, 4.8D}, Anos(Linha(Tabela, "Um"), "PC"))
        Next
    End Sub

    <Fact>
    Public Sub ValorSemLinhasEDBNull()
        For Each Tabela In Relatorios()
            ' Quatro has sales only in 2026, so the previous year holds DBNull instead of zero. In
            ' the salesperson report Quatro has two rows, hence All.
            Assert.All(Tabela.Select("Cliente = 'Quatro'"), Sub(r) Assert.IsType(Of DBNull)(r("VendasM_1")))
        Next
    End Sub

    <Fact>
    Public Sub IntervaloDeVendedoresPorCodigoInclusivo()
        Dim Tabela = Dados.Ler_Por_Vendedor(2026, 3, "V1'A", "V1'A")
        ' Bounds are inclusive on code, and an empty last bound sets no upper limit: V1'A onward
        ' gives Dora and Bruno.
        Assert.Equal({"Quatro"}, Coluna(Tabela, "Cliente"))
        Assert.Equal({"Bruno", "Dora"}, Coluna(Dados.Ler_Por_Vendedor(2026, 3, "V1'A", ""), "Vendedor"))
    End Sub

    <Fact>
    Public Sub IntervaloDePaisesPorDescricaoInclusivo()
        Dim Tabela = Dados.Ler_Por_Pais(2026, 3, "Ilha d'Madeira", "Ilha d'Madeira")
        Assert.Equal({"Quatro"}, Coluna(Tabela, "Cliente"))
        ' Bounds compare the country name: from Ilha d'Madeira onward gives Madeira and Portugal.
        Assert.Equal({"Quatro", "Um"}, Coluna(Dados.Ler_Por_Pais(2026, 3, "Ilha d'Madeira", ""), "Cliente"))
    End Sub

    <Fact>
    Public Sub Ler_Por_Pais_SomaOClienteDeTodosOsVendedores()
        Dim Tabela = Dados.Ler_Por_Pais(2026, 3, "", "")
        ' This is 5 from V1'A plus 1000 from V2 on one row.
        Assert.Equal(1005D, CDec(Linha(Tabela, "Quatro")("VendasAc")))
    End Sub

    <Fact>
    Public Sub PaisEmFaltaEmPaisesFicaNulo()
        For Each Tabela In Relatorios()
            ' The client with no PAISES match still appears, with a null country.
            Assert.IsType(Of DBNull)(Linha(Tabela, "Tres")("Pais"))
        Next
    End Sub
End Class
