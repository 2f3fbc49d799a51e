' Builds the SQL for two sales reports and three lookup lists, runs it through a new
' Geral.AcessoDados that takes its connection string from mySession, and returns the DataTable
' that DataTable_Get yields. Nothing is stored between calls, so the methods can be called in any
' order. Both report methods have the same shape. An outer query over DOCGCCAB headers gives one
' row per grouping key and customer. Twelve correlated subqueries then add month, year-to-date and
' cost figures for the chosen year and each of the three years before it.
Imports Geral.tabelas
Imports Syncfusion.Windows.Forms.Grid
''' <summary>
''' The class has no fields, and each method builds its own query text and its own data-access
''' object.
''' </summary>
Public Class Cl_Dados
    ''' <summary>
    ''' Returns every Vendedor row as two columns aliased Código and Nome, ordered by code. The
    ''' aliases are the column names callers see in the returned table.
    ''' </summary>
    Public Function ListaVendedores() As DataTable
        Dim sSql As String = String.Empty
        sSql = "SELECT Codigo AS Código, "
        sSql += " Nome AS Nome "
        sSql += " FROM Vendedor Order by Codigo "
        ' A new AcessoDados gets the session's connection string before DataTable_Get runs, so a
        ' changed session string takes effect on the next call.
        Dim Dados1 As New Geral.AcessoDados With {
            .ConectionString = mySession.ConnectionString.ToString
        }
        ListaVendedores = Dados1.DataTable_Get(sSql)
        ' The result was already assigned to the function name, so clearing this reference only
        ' ends the method's hold on the data-access object.
        Dados1 = Nothing
    End Function
    ''' <summary>
    ''' Follows the pattern of ListaVendedores over Paises, mapping Cod and Descr onto the same
    ''' Código and Nome aliases, so both lists expose identical column names.
    ''' </summary>
    Public Function ListaPaises() As DataTable
        Dim sSql As String = String.Empty
        sSql = "SELECT Cod AS Código, "
        sSql += " Descr AS Nome "
        sSql += " FROM Paises Order by Cod "
        Dim Dados1 As New Geral.AcessoDados With {
            .ConectionString = mySession.ConnectionString.ToString
        }
        ListaPaises = Dados1.DataTable_Get(sSql)
        Dados1 = Nothing
    End Function
    ''' <summary>
    ''' Returns one row per salesperson and customer pair: salesperson name, customer name and
    ''' country text, then four blocks of figures running from three years before iAno up to iAno.
    ''' iMes selects the single month for the M columns and the last month of the January-to-iMes
    ''' span for the Ac and PC columns. sPrVend and sUltVend bound the salesperson code, and two
    ''' empty strings mean no bound.
    ''' </summary>
    Public Function Ler_Por_Vendedor(ByVal iAno As Int16, ByVal iMes As Int16, ByVal sPrVend As String, ByVal sUltVend As String) As DataTable
        Dim sSql As String = String.Empty

        ' Vendedor and Pais come from outer joins, so they are NULL when the salesperson or
        ' country has no matching row. Cliente comes from the inner join below and is always
        ' present.
        sSql = " Select  v.Nome as 'Vendedor',cl.Nome as 'Cliente',p.Descr as 'Pais',"
        ' TPTERC is fixed at 2 below, so the sign factor depends only on c1.tpfstc. With tpfstc 2,
        ' ABS is 0, 0*2-1 = -1, and -1 * -1 = +1. With tpfstc 1 or 3, ABS is 1, 1*2-1 = 1, and 1 *
        ' -1 = -1. Lines of those documents are therefore subtracted from the sum instead of
        ' added.
        sSql += " (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1 "
        ' Lines are matched to their header on all four document key columns. ARTIGOS is outer
        ' joined, but the where clause tests a.ARTOUDES <> -1, which is not true for NULL. Lines
        ' with no matching article are therefore left out, just as with an inner join.
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        ' The subquery is correlated on both c.VENDEDOR and c.TERCEIRO and grouped by the same two
        ' columns, so it returns at most one row and can stand as a column. When no lines match it
        ' returns NULL, not 0. The test l1.ARTIGO >'' drops lines whose article code is empty or
        ' NULL.
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        ' VendasM_3 takes ANO = iAno - 3 and Month = iMes only. With iAno 10 and iMes 5, for
        ' example, it reads year 7, month 5, while the next two blocks read months 1 to 5 of year
        ' 7.
        sSql += " And c1.ANO = " & CInt(iAno - 3) & "  And Month(c1.Data) = " & iMes & "  And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as VendasM_3,"
        sSql += " (Select sum((l1.Valor) * ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB As c1 "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " And c1.ANO = " & CInt(iAno - 3) & "  And Month(c1.Data) <= " & iMes & "  And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as VendasAc_3,"
        ' PC_3 multiplies each line's quantity by the article's PCMPSIVA instead of using the line
        ' value. It applies the same sign factor and the same January-to-iMes span as VendasAc_3.
        sSql += " (Select sum((l1.QUANT*a.PCMPSIVA  )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1 "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " " & " And c1.ANO = " & CInt(iAno - 3) & " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as PC_3,"
        ' These constant 0.0 columns only reserve slots in the result, and no expression in this
        ' method computes them.
        sSql += " 0.0 as Varia_3,0.0 as Margem_3,0.0 as MargemV_3,"

        ' The next three blocks repeat the three above with ANO = iAno - 2, and only the year and
        ' the column suffix change. An edit to any shared filter has to be copied into all twelve
        ' subqueries to keep the years comparable.
        sSql += " (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1 "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " And c1.ANO = " & CInt(iAno - 2) & " And Month(c1.Data) = " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as VendasM_2,"
        sSql += " (Select sum((l1.Valor)* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1 "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " And c1.ANO = " & CInt(iAno - 2) & " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as VendasAc_2,"
        sSql += " (Select sum((l1.QUANT*a.PCMPSIVA  )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1 "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " And c1.ANO = " & CInt(iAno - 2) & " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as PC_2,"
        sSql += " 0.0 as Varia_2,0.0 as Margem_2,0.0 as MargemV_2,"

        ' This block and the next two use iAno - 1 and the suffix _1.
        sSql += "(Select sum((l1.VALOR ) * ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB As c1 "
        sSql += " Inner Join DOCGCLIN As l1 On l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS As a On l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " And c1.ANO = " & CInt(iAno - 1) & " And Month(c1.Data) = " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as VendasM_1,"
        sSql += " (Select sum((l1.Valor)* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1 "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " And c1.ANO = " & CInt(iAno - 1) & " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as VendasAc_1,"
        sSql += " (Select sum((l1.QUANT*a.PCMPSIVA  )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1 "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " And c1.ANO = " & CInt(iAno - 1) & " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as PC_1,"
        sSql += " 0.0 as Varia_1,0.0 as Margem_1,0.0 as MargemV_1,"

        ' The last block uses iAno itself and has no suffix.
        sSql += " (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1 "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " And c1.ANO = " & CInt(iAno) & " And Month(c1.Data) = " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as VendasM,"
        sSql += " (Select sum((l1.Valor)* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1 "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " And c1.ANO = " & CInt(iAno) & " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as VendasAc,"
        sSql += " (Select sum((l1.QUANT*a.PCMPSIVA  )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1 "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo"
        sSql += " where  c1.VENDEDOR = c.VENDEDOR And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >''"
        sSql += " And c1.ANO = " & CInt(iAno) & " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) " & "group by c1.VENDEDOR , c1.TERCEIRO  ) as PC,"
        ' This is the final select item, so it has no trailing comma before FROM.
        sSql += " 0.0 as Varia,0.0 as Margem,0.0 as MargemV"
        ' Each header row c passes the same AREAG, TPTERC, NATCONTA and NVIAS filters as the
        ' subqueries. The inner join to CLIENTES drops headers whose TERCEIRO has no customer row.
        sSql += " From DOCGCCAB As c "
        sSql += " inner Join CLIENTES as cl ON cl.CODIGO =c.TERCEIRO "

        sSql += " Left outer Join PAISES as p ON p.COD=cl.PAIS "
        sSql += " Left outer Join Vendedor as v ON v.Codigo=c.Vendedor"

        ' A pair gets a row only if it has at least one matching header in the four years with a
        ' month no later than iMes. Individual year figures for that pair can still be NULL.
        sSql += " where c.ANO >= " & CInt(iAno - 3) & " and c.Ano<=" & CInt(iAno) & " "
        ' The month limit applies to every year in the span, not only to iAno, so the outer rows
        ' cover the same months as the year-to-date subqueries.
        sSql += " And Month(c.Data) <= " & iMes & " "
        sSql += " And (c.AREAG = 4) And (c.TPTERC = 2) And (c.NATCONTA = 1) And (c.NVIAS <> - 1)"

        ' The range is applied when either bound is given, and an empty last bound leaves it open
        ' at the top. Both bounds are inclusive and compared as strings on the salesperson code.
        ' Single quotes are doubled so that a quote in a bound stays inside the SQL literal.
        If sPrVend <> "" Or sUltVend <> "" Then sSql += " and c.Vendedor>='" & Replace(sPrVend, "'", "''") & "' " & If(sUltVend <> "", " and c.Vendedor<='" & Replace(sUltVend, "'", "''") & "' ", "")

        ' Grouping on the two keys plus every selected text column collapses a pair's many headers
        ' into one row. The subqueries reference only c.VENDEDOR and c.TERCEIRO, which are both
        ' grouped.
        sSql += " Group by c.VENDEDOR , c.TERCEIRO, cl.Nome, cl.PAIS, p.DESCR,v.Nome "
        ' Rows are sorted by salesperson name and then customer name, not by code. Pairs whose
        ' salesperson has no Vendedor row carry a NULL name and sort together.
        sSql += " order by v.Nome , cl.Nome"

        ' iAno and iMes enter the text as numbers, and only the two bounds were quoted, so the
        ' finished string is sent as built.
        Dim Dados1 As New Geral.AcessoDados With {
            .ConectionString = mySession.ConnectionString.ToString
        }
        Ler_Por_Vendedor = Dados1.DataTable_Get(sSql)
        Dados1 = Nothing
    End Function
    ''' <summary>
    ''' Returns every column of every Empresa row, so callers get whatever columns that table has.
    ''' </summary>
    Public Function LerEmpresa() As DataTable
        Dim sSql As String = String.Empty
        sSql = "SELECT * From Empresa "
        Dim Dados1 As New Geral.AcessoDados With {
            .ConectionString = mySession.ConnectionString.ToString
        }
        LerEmpresa = Dados1.DataTable_Get(sSql)
        Dados1 = Nothing
    End Function
    ''' <summary>
    ''' Uses the twelve-figure layout of Ler_Por_Vendedor but groups by customer and country, with
    ''' Pais and Cliente as the leading columns. sPrPais and sUltPais bound the country description.
    ''' </summary>
    Public Function Ler_Por_Pais(ByVal iAno As Int16, ByVal iMes As Int16, ByVal sPrPais As String, ByVal sUltPais As String) As DataTable
        Dim sSql As String = String.Empty
        sSql = " Select  p.Descr As 'Pais',cl.Nome as 'Cliente',"
        sSql += "  (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        ' Each subquery joins Clientes again as cl1 to reach the customer's country. Because of
        ' cl1.Pais = cl.pais in the where clause, lines whose customer has a NULL country, or no
        ' row at all, contribute nothing.
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        ' c1.TERCEIRO is tied to the outer customer, whose country is the one compared, so the
        ' figures are that customer's totals across all salespeople. Grouping by cl1.Pais and
        ' c1.TERCEIRO leaves at most one row.
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno - 3) & "  "
        sSql += " And Month(c1.Data) = " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as VendasM_3,"

        sSql += " (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno - 3) & "  "
        sSql += " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as VendasAc_3,"

        ' As in the salesperson report, the cost column uses quantity times PCMPSIVA with the same
        ' sign factor, over January to iMes.
        sSql += " (Select sum((l1.QUANT*a.PCMPSIVA )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno - 3) & "  "
        sSql += " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as PC_3,"
        sSql += " 0.0 as Varia_3,0.0 as Margem_3,0.0 as MargemV_3,"
        ' The blocks from here step through iAno - 2, iAno - 1 and iAno. Each block holds the
        ' single-month, year-to-date and cost figures in that order.
        sSql += " (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno - 2) & "  "
        sSql += " And Month(c1.Data) = " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as VendasM_2,"

        sSql += " (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno - 2) & "  "
        sSql += " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as VendasAc_2,"

        sSql += " (Select sum((l1.QUANT*a.PCMPSIVA )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno - 2) & "  "
        sSql += " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as PC_2,"
        sSql += " 0.0 as Varia_2,0.0 as Margem_2,0.0 as MargemV_2,"

        sSql += " (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno - 1) & "  "
        sSql += " And Month(c1.Data) = " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as VendasM_1,"

        sSql += " (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno - 1) & "  "
        sSql += " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as VendasAc_1,"

        sSql += " (Select sum((l1.QUANT*a.PCMPSIVA )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno - 1) & "  "
        sSql += " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as PC_1,"
        sSql += " 0.0 as Varia_1,0.0 as Margem_1,0.0 as MargemV_1,"

        ' These are the figures for the requested year itself, without a suffix.
        sSql += " (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno) & "  "
        sSql += " And Month(c1.Data) = " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as VendasM,"

        sSql += " (Select sum((l1.VALOR )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno) & "  "
        sSql += " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as VendasAc,"

        sSql += " (Select sum((l1.QUANT*a.PCMPSIVA )* ((ABS(c1.TPTERC - c1.tpfstc) * 2 - 1) * -1)) from DOCGCCAB as c1  "
        sSql += " Inner Join DOCGCLIN as l1 ON l1.TPDOCUM =c1.TPDOC And l1.ANO=c1.ANO And l1.SERIE =c1.SERIE And l1.NNUMDOC =c1.NNUMDOC "
        sSql += " Left outer Join ARTIGOS as a ON l1.ARTIGO=a.Codigo left outer Join Clientes as Cl1 ON cl1.Codigo=c1.Terceiro "
        sSql += " where  cl1.Pais = cl.pais And c1.TERCEIRO = c.TERCEIRO And a.ARTOUDES <> -1 And l1.ARTIGO >'' And c1.ANO = " & CInt(iAno) & "  "
        sSql += " And Month(c1.Data) <= " & iMes & " And (c1.AREAG = 4) And (c1.TPTERC = 2) And (c1.NATCONTA = 1) And (c1.NVIAS <> -1) "
        sSql += " Group by cl1.Pais , c1.TERCEIRO  ) as PC,"
        sSql += " 0.0 as Varia,0.0 as Margem,0.0 as MargemV"
        ' There is no salesperson join or salesperson filter here, so every salesperson's
        ' documents count toward a customer's figures.
        sSql += " From DOCGCCAB As c  "
        sSql += " inner Join CLIENTES as cl ON cl.CODIGO =c.TERCEIRO  "


        ' PAISES is outer joined, so when no range is given a customer whose country code has no
        ' PAISES row still appears with a NULL Pais.
        sSql += " Left outer Join PAISES as p ON p.COD=cl.PAIS  "
        ' The outer filters match the subqueries' header conditions, and the month limit applies
        ' across all four years, as in Ler_Por_Vendedor.
        sSql += " where c.ANO >= " & CInt(iAno - 3) & " And c.Ano <= " & CInt(iAno) & " And Month(c.Data) <= " & iMes & " And (c.AREAG = 4) And (c.TPTERC = 2) And (c.NATCONTA = 1) And (c.NVIAS <> -1) "
        ' The range compares country descriptions, not codes, as inclusive strings, and an empty
        ' last bound leaves it open at the top. When a bound is given, customers with no matching
        ' PAISES row have a NULL Descr and drop out.
        If sPrPais <> "" Or sUltPais <> "" Then sSql += " and p.Descr>='" & Replace(sPrPais, "'", "''") & "' " & If(sUltPais <> "", " and p.Descr<='" & Replace(sUltPais, "'", "''") & "' ", "")

        ' c.TERCEIRO alone already fixes cl.Nome, cl.PAIS and the country columns, so each
        ' customer yields one row. The other columns are grouped because they are selected or must
        ' be.
        sSql += " Group by c.TERCEIRO, cl.Nome, p.cod, p.DESCR, cl.PAIS "
        ' Rows are ordered by country description and then customer name. Customers with a NULL
        ' description sort together.
        sSql += " order by p.Descr , cl.Nome"

        Dim Dados1 As New Geral.AcessoDados With {
            .ConectionString = mySession.ConnectionString.ToString
        }
        Ler_Por_Pais = Dados1.DataTable_Get(sSql)
        Dados1 = Nothing
    End Function
End Class
