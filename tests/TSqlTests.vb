<Collection("Banco")>
Public Class TSqlTests
    <Fact>
    Public Sub Reescreve_as_formas_TSql_e_devolve_o_resultado_do_MariaDB()
        Banco.Executar("DROP TABLE IF EXISTS TESTE_TSQL", "CREATE TABLE TESTE_TSQL (CD INT, DT DATETIME, NR DECIMAL(10,2))",
                       "INSERT INTO dbo.TESTE_TSQL VALUES (1, '2024-01-05 10:00:00', 1.5), (2, '2024-01-20 00:00:00', NULL), (3, '2024-02-01 00:00:00', 7)")
        Assert.Equal(1.5D, CDec(Banco.Valor("SELECT ISNULL((SELECT TOP 1 NR FROM DBO.TESTE_TSQL WITH (NOLOCK) WHERE DT <= CONVERT(DATETIME, '2024-01-31', 102) ORDER BY CD),0)")))
        Assert.Equal(0D, CDec(Banco.Valor("SELECT ISNULL((SELECT TOP 1 NR FROM DBO.TESTE_TSQL WHERE CONVERT(DATE, DT, 102) = CONVERT(DATE, '2024-01-20', 102)),0)")))
        Assert.Equal(1L, CLng(Banco.Valor("SELECT COUNT(*) FROM TESTE_TSQL WHERE DT < GETDATE() AND CD = (SELECT TOP 1 CD FROM TESTE_TSQL ORDER BY CD DESC)")))
        Assert.Equal(0L, CLng(Banco.Valor("SELECT ISDATE('31/12/2000')")))
        Assert.Equal("a\b dbo.x ISNULL(", Banco.Valor("SELECT 'a\b dbo.x ISNULL('"))
    End Sub
End Class
