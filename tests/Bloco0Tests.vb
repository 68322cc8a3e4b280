''' <summary>
''' Exercises the bloco0 mode of the start program against fixture rows: the constructor runs
''' dados/bloco0.sql and resets the session variables, Gerar calls Programa.ExportarBloco0 with
''' company 1, branch 1, a period and a temp file, then reads the written lines back. Registros
''' reduces those lines to their record codes so one assertion can check the whole record order.
''' Most tests change fixture rows with Banco.Executar before generating, and some call Gerar twice
''' to compare outputs. xUnit builds a new instance for every test, so the script and the session
''' values are applied again before each test.
''' </summary>
<Collection("Banco")>
Public Class Bloco0Tests

    ''' <summary>
    ''' Tests that set X_PDV or another company are not seen by the next test, because these three
    ''' session values are written here before every test.
    ''' </summary>
    Public Sub New()
        ' The script is read from a dados folder under the test output directory, so it must be
        ' copied there at build, and the whole file goes to Executar as one command.
        Banco.Executar(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dados", "bloco0.sql")))
        Variaveis.X_PDV = False
        Variaveis.Codigo_Empresa = 1
        Variaveis.Codigo_Filial = 1
    End Sub

    ''' <summary>Runs the bloco0 mode of the start and returns the lines of the file it writes.</summary>
    Private Function Gerar(inicio As String, fim As String, ParamArray extras As String()) As String()
        ' GetTempFileName already creates an empty file, so an export that writes nothing leaves
        ' ReadAllLines returning an empty array rather than failing.
        Dim arquivo = Path.GetTempFileName()
        ' Arguments are mode, company, branch, start, end and output path, with any extras
        ' appended after; the tests pass the inventory date as the only extra.
        Programa.ExportarBloco0({"bloco0", "1", "1", inicio, fim, arquivo}.Concat(extras).ToArray)
        Return File.ReadAllLines(arquivo, Text.Encoding.GetEncoding("ISO-8859-1"))
    End Function

    ''' <summary>
    ''' Every line starts with "|", so index 0 of the split is empty and index 1 is the record code,
    ''' e.g. "|0990|24|" gives "0990".
    ''' </summary>
    Private Shared Function Registros(linhas As String()) As String
        Return String.Join(" ", linhas.Select(Function(l) l.Split("|"c)(1)))
    End Function

    <Fact>
    Public Sub Gera_o_bloco_0_inteiro_do_periodo_com_o_inventario()
        ' The third argument is the inventory date, which is what brings item 103 into 0200.
        Dim linhas = Gerar("01/01/2024", "31/01/2024", "31/12/2023")
        ' Children follow their parent here: 0175 after its 0150, and 0205 and 0220 after their
        ' 0200.
        Assert.Equal("0000 0001 0002 0005 0100 0150 0175 0150 0150 0150 0190 0190 0190 0190 0200 0205 0200 0220 0200 0200 0400 0450 0460 0990", Registros(linhas))
        Assert.Equal("|0000|018|0|01012024|31012024|METALURGICA EXEMPLO LTDA|11222333000181||SC|255555555|4205407|12345||A|0|", linhas(0))
        ' All lines belong to block 0, so the 0990 total equals the array length, 24 here,
        ' counting 0990 itself.
        Assert.Equal("|0990|" & linhas.Length & "|", linhas.Last)
        ' Each 0175 follows the 0150 of its participant; an old IE "ISENTO" writes none.
        Assert.StartsWith("|0150|10|JOSE DA SILVA  COMERCIO|1058|12345678000190|||", linhas(5))
        ' Index 6 holds the change record for the participant written at index 5.
        Assert.Equal("|0175|08012024|03|JOSE DA SILVA|", linhas(6))
        ' An exempt CT-e OS recipient is written with its rural producer registration.
        Assert.StartsWith("|0150|12|TRANSPORTADORA RURAL|1058|98765432000110||112223|", linhas(8))
        ' The four units come out in alphabetical order.
        Assert.Equal({"|0190|CX|CAIXA|", "|0190|KG|QUILOGRAMA|", "|0190|PC|PECA|", "|0190|UN|UNIDADE|"}, linhas.Skip(10).Take(4))
        Assert.Equal("|0200|100|PARAFUSO M6|||UN|00|73181500||73||17,00|0100100|", linhas(14))
        ' The 0205 sits right after the 0200 of item 100 at index 14.
        Assert.Equal("|0205|PARAFUSO ANTIGO|05012024|05012024|7890000000000|", linhas(15))
        Assert.Equal("|0200|101|ARRUELA LISA|7891234567895||CX|00|73182200||07||17,00||", linhas(16))
        ' From layout 016 on the 0220 carries a barcode field after the factor.
        Assert.Equal("|0220|UN|12,000000|7890000000017|", linhas(17))
        ' The inventory adds the item in stock on the inventory date that the period did not list.
        Assert.Equal("|0200|103|TINTA BRANCA|||PC|00|32091000||99||17,00||", linhas(19))
        ' These are the three lines just before the closing 0990.
        Assert.Equal({"|0400|5102|VENDA DE MERCADORIA|", "|0450|1|DOCUMENTO EMITIDO POR ME|", "|0460|1|OBSERVACAO FISCAL|"}, linhas.Skip(20).Take(3))
    End Sub

    <Fact>
    Public Sub Sem_inventario_nem_configuracao()
        ' Without an inventory date, item 103 never reaches 0200.
        Assert.DoesNotContain(Gerar("01/01/2024", "31/01/2024"), Function(l) l.StartsWith("|0200|103|"))
        Banco.Executar("DELETE FROM TBL_EMPRESAS_FILIAIS_CONFIGURACOES_SPED")
        ' With no SPED configuration for the branch nothing is written, so the temp file stays
        ' empty.
        Assert.Empty(Gerar("01/01/2024", "31/01/2024"))
    End Sub

    <Fact>
    Public Sub Data_invalida_na_linha_de_comando_mostra_a_mensagem_e_nada_escreve()
        ' A fresh name that does not yet exist, unlike GetTempFileName, lets the final check prove
        ' the export created no file.
        Dim arquivo = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))
        ' Caixas closes the message box; otherwise the modal box would block the call.
        Using caixas As New Caixas
            ' 31/02/2024 is not a real date, so the start date fails to parse.
            Programa.ExportarBloco0({"bloco0", "1", "1", "31/02/2024", "31/03/2024", arquivo})
            Assert.Single(caixas.Mensagens, Function(m) m.Contains(": Parâmetros inválidos."))
        End Using
        Assert.False(File.Exists(arquivo))
    End Sub

    <Fact>
    Public Sub Versao_do_leiaute_pelo_ano_e_em_2012_pelo_mes_final()
        ' The 2012 layout version depends on the final month: June gives 005 and July gives 006,
        ' while later years go by year.
        Assert.Equal("005", Gerar("01/06/2012", "30/06/2012")(0).Split("|"c)(2))
        Assert.Equal("006", Gerar("01/07/2012", "31/07/2012")(0).Split("|"c)(2))
        Assert.Equal("016", Gerar("01/01/2022", "31/01/2022")(0).Split("|"c)(2))
    End Sub

    <Fact>
    Public Sub Codigo_do_item_pelo_codigo_nfce_pela_identificacao_ou_pelo_material()
        ' With block K off, only items 100 and 101 remain in 0200.
        Banco.Executar("UPDATE TBL_EMPRESAS_FILIAIS_CONFIGURACOES_SPED SET X_BLOCO_K = 0",
                       "UPDATE SEL_EXPORTA_SPED_FISCAL_NOTAS_FATURAMENTO_ITENS SET DS_CODIGO_NFCE = 'NFCE-6' WHERE CD_MATERIAL = 100")
        ' IndexOf from position 6 finds the pipe after the item code, so "|0200|101|ARRUELA..."
        ' becomes "|0200|101|".
        Assert.Equal({"|0200|NFCE-6|", "|0200|101|"}, Gerar("01/01/2024", "31/01/2024").Where(Function(l) l.StartsWith("|0200|")).Select(Function(l) l.Substring(0, l.IndexOf("|", 6) + 1)))
        ' With this flag set, item 101 is coded by its identification ARR-1, while item 100 keeps
        ' its NFC-e code, so the NFC-e code takes precedence.
        Banco.Executar("UPDATE TBL_EMPRESAS SET NR_CODIGO_PRODUTO_NFE = 1")
        Assert.Equal({"|0200|NFCE-6|", "|0200|ARR-1|"}, Gerar("01/01/2024", "31/01/2024").Where(Function(l) l.StartsWith("|0200|")).Select(Function(l) l.Substring(0, l.IndexOf("|", 6) + 1)))
    End Sub

    <Fact>
    Public Sub Antes_de_2023_com_bloco_K_escreve_0210_e_antes_do_leiaute_016_o_0220_sem_codigo_de_barras()
        ' Both views are moved back three years so that the January 2021 period still has notes
        ' and production orders.
        Banco.Executar("UPDATE SEL_EXPORTA_SPED_FISCAL_NOTAS_FATURAMENTO_ITENS SET DT_EMISSAO = DATE_SUB(DT_EMISSAO, INTERVAL 3 YEAR)",
                       "UPDATE SEL_EXPORTA_SPED_FISCAL_ORDEM_PRODUCAO_REG0200 SET DT_EMISSAO = DATE_SUB(DT_EMISSAO, INTERVAL 3 YEAR)")
        Dim linhas = Gerar("01/01/2021", "31/01/2021")
        ' The 0220 ends after the factor, without the barcode field.
        Assert.Contains("|0220|UN|12,000000|", linhas)
        ' The line right after the 0200 of item 102 must be its 0210.
        Assert.Equal("|0210|103|2,500000|1,250|", linhas(Array.IndexOf(linhas, linhas.First(Function(l) l.StartsWith("|0200|102|"))) + 1))
        Assert.Equal("|0990|" & linhas.Length & "|", linhas.Last)
    End Sub

    <Fact>
    Public Sub Com_X_PDV_le_so_as_notas_faturadas_e_o_PDV()
        Variaveis.X_PDV = True
        Dim linhas = Gerar("01/01/2024", "31/01/2024")
        ' Compared with the full run, one 0150, two 0190 and the 0205 are gone.
        Assert.Equal("0000 0001 0002 0005 0100 0150 0175 0150 0150 0190 0190 0200 0200 0220 0400 0450 0460 0990", Registros(linhas))
    End Sub

    <Fact>
    Public Sub Unidades_do_0190_e_conversoes_0220_seguem_os_itens_do_0200()
        ' Item 104 exists only in the K220E view, with unit M3 and a tributable unit LT at factor
        ' 0.3.
        Banco.Executar("INSERT INTO TBL_MATERIAIS_UNIDADES VALUES ('M3', 'METRO CÚBICO')", "INSERT INTO TBL_UNIDADE_TRIBUTAVEL VALUES (104, 'LT', 0.3, '')",
                       "INSERT INTO SEL_EXPORTA_SPED_FISCAL_K220E_REG0200 (CD_EMPRESA, CD_FILIAL, DT_EMISSAO, CD_MATERIAL, DS_MATERIAL, CD_IDENTIFICACAO, DS_UNIDADE_ABREVIATURA, " &
                       "CD_TIPO_ITEM, CD_NCM, CD_GENERO, AL_ICMS_DENTRO_UF) VALUES (1, 1, '2024-01-12', 104, 'SERRAGEM DE PINUS', 'SER-5', 'M3', '06', '44013900', '44', 19.5)")
        ' An item that only the K220E view lists gets its unit, its conversion and the conversion's unit.
        Dim linhas = Gerar("01/01/2024", "31/01/2024")
        ' The conversion of item 104 has no barcode, so that field is empty.
        Assert.Equal("|0220|LT|0,300000||", linhas(Array.FindIndex(linhas, Function(l) l.StartsWith("|0200|104|")) + 1))
        ' LT and M3 join the 0190 only because item 104 needs them.
        Assert.Equal({"CX", "KG", "LT", "M3", "UN"}, Unidades0190(linhas))
        Assert.Equal("|0990|" & linhas.Length & "|", linhas.Last)
        ' With model 55 off, the items of the model 55 notes leave 0200, and their units leave 0190.
        Banco.Executar("UPDATE TBL_EMPRESAS_FILIAIS_CONFIGURACOES_SPED SET X_C170_MODELO_55 = 0")
        ' CX and UN belonged only to model 55 items, so they disappear.
        Assert.Equal({"KG", "LT", "M3"}, Unidades0190(Gerar("01/01/2024", "31/01/2024")))
    End Sub

    <Fact>
    Public Sub Exporta_a_empresa_e_a_filial_pedidas_e_nao_as_da_sessao()
        Banco.Executar("INSERT INTO TBL_EMPRESAS VALUES (2, 'OUTRA', 1)", "INSERT INTO TBL_EMPRESAS_FILIAIS (CD_EMPRESA, CD_FILIAL, X_ATIVA, X_NOME_VENDA_MATERIAIS) VALUES (2, 2, 1, 1)",
                       "INSERT INTO TBL_EMPRESAS_FILIAIS_CONFIGURACOES_SPED (CD_EMPRESA, CD_FILIAL, CD_ATIVIDADE, CD_CLAS_ESTAB_IND, X_GERAR_1601) VALUES (2, 2, 1, '01', 0)")
        ' The first run uses session company and branch 1, the same values passed as arguments.
        Dim esperado = Gerar("01/01/2024", "31/01/2024", "31/12/2023")
        Variaveis.Codigo_Empresa = 2
        Variaveis.Codigo_Filial = 2
        ' The output stays identical after the session moves to company 2, branch 2, so only the
        ' arguments choose what is exported.
        Assert.Equal(esperado, Gerar("01/01/2024", "31/01/2024", "31/12/2023"))
    End Sub

    <Fact>
    Public Sub CPF_no_campo_do_CPF_no_1601_e_codigo_06_no_0175_e_CEST_do_inventario()
        ' Entity 13 becomes a CPF holder, item 103 gains a CEST, and a log row records a change of
        ' entity 11's CNPJ field on 09/01/2024.
        Banco.Executar("UPDATE TBL_ENTIDADES SET NR_CPFCNPJ = '987.654.321-00' WHERE CD_ENTIDADE = 13", "UPDATE TBL_MATERIAIS SET CD_CEST = '28.038.00' WHERE CD_MATERIAL = 103",
                       "INSERT INTO TBL_LOG (DS_TABELA, CD_CHAVE_TABELA, DS_CAMPO, DS_DADOS_ANTERIORES, DS_DADOS_ATUAIS, DT_LOG, CD_USUARIO) " &
                       "VALUES ('TBL_ENTIDADES', 11, 'txt_NrCNPJ', '123.456.789-00', '123.456.789-01', '2024-01-09 10:00:00', 1)")
        Dim linhas = Gerar("01/01/2024", "31/01/2024", "31/12/2023")
        ' The CPF goes to the CPF field and leaves the CNPJ field empty.
        Assert.Contains(linhas, Function(l) l.StartsWith("|0150|98765432100|CLIENTE CARTAO|1058||98765432100|254111222|"))
        ' The 0175 uses the log date and code 06 and gives the previous value as digits only.
        Assert.Contains("|0175|09012024|06|12345678900|", linhas)
        ' The inventory stage writes the CEST from version 011 on, as the period stage does.
        Assert.Contains("|0200|103|TINTA BRANCA|||PC|00|32091000||99||17,00|2803800|", linhas)
    End Sub

    ''' <summary>
    ''' Field 2 of a 0190 line is the unit code.
    ''' </summary>
    Private Shared Function Unidades0190(linhas As String()) As String()
        Return linhas.Where(Function(l) l.StartsWith("|0190|")).Select(Function(l) l.Split("|"c)(2)).ToArray
    End Function
End Class
