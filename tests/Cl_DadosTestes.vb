Public Class Cl_DadosTestes
    Implements IClassFixture(Of BaseDeTeste)

    Private ReadOnly Dados As New Cl_Dados

    Private Shared Function Coluna(ByVal Tabela As DataTable, ByVal sColuna As String) As Object()
        Return Tabela.Rows.Cast(Of DataRow).Select(Function(r) r(sColuna)).ToArray()
    End Function

    Private Shared Function Linha(ByVal Tabela As DataTable, ByVal sCliente As String, Optional ByVal sVendedor As String = Nothing) As DataRow
        Return Tabela.Rows.Cast(Of DataRow).Single(Function(r) r("Cliente") = sCliente AndAlso (sVendedor Is Nothing OrElse r("Vendedor") = sVendedor))
    End Function

    ' One test a job.

    <Fact>
    Public Sub ListaVendedores_DevolveCodigoENomePorCodigo()
        Dim Tabela = Dados.ListaVendedores()
        Assert.Equal({"Código", "Nome"}, Tabela.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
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
        Assert.Equal({"Ana", "Ana", "Ana", "Bruno", "Dora"}, Coluna(Tabela, "Vendedor"))
        Assert.Equal({"Dois", "Tres", "Um", "Dois", "Quatro"}, Coluna(Tabela, "Cliente"))
        Assert.Equal(120D, CDec(Linha(Tabela, "Um")("VendasAc")))
    End Sub

    <Fact>
    Public Sub Ler_Por_Pais_DevolveUmaLinhaPorCliente()
        Dim Tabela = Dados.Ler_Por_Pais(2026, 3, "", "")
        Assert.Equal({"Tres", "Dois", "Quatro", "Um"}, Coluna(Tabela, "Cliente"))
        Assert.Equal(100D, CDec(Linha(Tabela, "Um")("VendasM")))
    End Sub

    ' The rules that both reports rest on.

    <Fact>
    Public Sub Tpfstc2Soma_1E3Subtraem()
        Dim Vendedor = Linha(Dados.Ler_Por_Vendedor(2026, 3, "", ""), "Dois", "Ana")
        Assert.Equal(89D, CDec(Vendedor("VendasM")))
        Assert.Equal(-10D, CDec(Vendedor("PC")))
        Dim Pais = Linha(Dados.Ler_Por_Pais(2026, 3, "", ""), "Dois")
        Assert.Equal(1089D, CDec(Pais("VendasM")))
        Assert.Equal(10D, CDec(Pais("PC")))
    End Sub

    <Fact>
    Public Sub ArtigoAnuladoOuEmFaltaFicaDeFora()
        Assert.Equal(40D, CDec(Linha(Dados.Ler_Por_Vendedor(2026, 3, "", ""), "Tres")("VendasM")))
        Assert.Equal(40D, CDec(Linha(Dados.Ler_Por_Pais(2026, 3, "", ""), "Tres")("VendasM")))
    End Sub

    <Fact>
    Public Sub MesEAcumuladoEmCadaAno()
        For Each Tabela In {Dados.Ler_Por_Vendedor(2026, 3, "", ""), Dados.Ler_Por_Pais(2026, 3, "", "")}
            Dim Um = Linha(Tabela, "Um")
            Assert.Equal({100D, 120D, 30D, 34D, 50D, 56D, 70D, 78D},
                {Um("VendasM"), Um("VendasAc"), Um("VendasM_1"), Um("VendasAc_1"),
                 Um("VendasM_2"), Um("VendasAc_2"), Um("VendasM_3"), Um("VendasAc_3")})
        Next
    End Sub

    <Fact>
    Public Sub CustoEQuantidadeVezesPcmpsiva()
        For Each Tabela In {Dados.Ler_Por_Vendedor(2026, 3, "", ""), Dados.Ler_Por_Pais(2026, 3, "", "")}
            Dim Um = Linha(Tabela, "Um")
            Assert.Equal({14.4D, 4.8D, 4.8D, 4.8D}, {Um("PC"), Um("PC_1"), Um("PC_2"), Um("PC_3")})
        Next
    End Sub

    <Fact>
    Public Sub ValorSemLinhasEDBNull()
        Assert.IsType(Of DBNull)(Linha(Dados.Ler_Por_Vendedor(2026, 3, "", ""), "Tres")("VendasM_1"))
        Assert.IsType(Of DBNull)(Linha(Dados.Ler_Por_Pais(2026, 3, "", ""), "Tres")("VendasM_1"))
    End Sub

    <Fact>
    Public Sub IntervaloDeVendedoresPorCodigoInclusivo()
        Dim Tabela = Dados.Ler_Por_Vendedor(2026, 3, "V1'A", "V1'A")
        Assert.Equal({"Quatro"}, Coluna(Tabela, "Cliente"))
    End Sub

    <Fact>
    Public Sub IntervaloDePaisesPorDescricaoInclusivo()
        Dim Tabela = Dados.Ler_Por_Pais(2026, 3, "Ilha d'Madeira", "Ilha d'Madeira")
        Assert.Equal({"Quatro"}, Coluna(Tabela, "Cliente"))
    End Sub

    <Fact>
    Public Sub Ler_Por_Pais_SomaOClienteDeTodosOsVendedores()
        Dim Tabela = Dados.Ler_Por_Pais(2026, 3, "", "")
        Assert.Equal(1089D, CDec(Linha(Tabela, "Dois")("VendasAc")))
    End Sub

    <Fact>
    Public Sub PaisEmFaltaEmPaisesFicaNulo()
        Assert.IsType(Of DBNull)(Linha(Dados.Ler_Por_Vendedor(2026, 3, "", ""), "Tres")("Pais"))
        Assert.IsType(Of DBNull)(Linha(Dados.Ler_Por_Pais(2026, 3, "", ""), "Tres")("Pais"))
    End Sub
End Class
