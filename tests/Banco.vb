''' <summary>
''' Starts the program's session once, as Sub Main does, over the stand-in database, and runs SQL
''' to lay out each test's rows.
''' </summary>
Public Module Banco
    Private _iniciado As Boolean

    Public Sub Iniciar()
        If Not _iniciado Then
            Programa.Iniciar()
            _iniciado = True
        End If
    End Sub

    Public Sub Executar(ParamArray comandos As String())
        Iniciar()
        For Each comando In comandos
            CnBanco.Execute(comando)
        Next
    End Sub

    Public Function Valor(sql As String) As Object
        Iniciar()
        Return retornarValorConsulta(Of Object)(sql, Nothing, False)
    End Function
End Module

''' <summary>All tests share one database and one session, so they run one at a time.</summary>
<CollectionDefinition("Banco", DisableParallelization:=True)>
Public Class ColecaoBanco
End Class
