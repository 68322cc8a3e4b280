Imports System.Dynamic
Imports System.Reflection
Imports ADODB
Imports Mivorio.Empresarial.BD

Namespace Global.Mivorio.Empresarial.Repositorio

    ''' <summary>
    ''' Reads query results into objects, by column name. Values given after the SQL fill its "?"
    ''' placeholders in order.
    ''' </summary>
    Public Class RepositorioBaseEmpresarial
        Private Shared _instancia As New RepositorioBaseEmpresarial

        Public Shared Function ObterInstancia() As RepositorioBaseEmpresarial
            Return _instancia
        End Function

        ''' <summary>The log table lives in the same database.</summary>
        Public Shared Function ObterInstanciaLog() As RepositorioBaseEmpresarial
            Return _instancia
        End Function

        ''' <summary>The open recordset of the query, its "?" placeholders filled in order.</summary>
        Public Function Consultar(sql As String, parametros As Object()) As Recordset
            Return New Command With {.ActiveConnection = CnBanco, .CommandText = sql}.Execute(Parameters:=parametros)
        End Function

        Public Function BuscarTodosPorQuery(Of T)(ByVal sql As String, ParamArray parametros As Object()) As List(Of T)
            Dim lista As New List(Of T)
            Dim rs = Consultar(sql, parametros)
            While Not rs.EOF
                lista.Add(Mapear(Of T)(rs))
                rs.MoveNext()
            End While
            Return lista
        End Function

        ''' <summary>The first row, or Nothing (zero for a simple type) when there is none.</summary>
        Public Function BuscarPorQuery(Of T)(ByVal sql As String, ParamArray parametros As Object()) As T
            Return BuscarTodosPorQuery(Of T)(sql, parametros).FirstOrDefault
        End Function

        ''' <summary>The first row as an object whose columns read by name, or Nothing.</summary>
        Public Function BuscarPorQuery(ByVal sql As String, ParamArray parametros As Object()) As Object
            Dim rs = Consultar(sql, parametros)
            If rs.EOF Then Return Nothing
            Dim linha As IDictionary(Of String, Object) = New ExpandoObject
            For i = 0 To rs.Fields.Count - 1
                linha(rs.Fields(i).Name) = rs.Fields(i).Value
            Next
            Return linha
        End Function

        ''' <summary>
        ''' A simple type takes the first column. A class takes each column into the property of
        ''' the same name, ignoring case; "Entidade.Nome" goes into the Nome of its Entidade.
        ''' </summary>
        Private Function Mapear(Of T)(rs As Recordset) As T
            If GetType(T).IsPrimitive OrElse GetType(T) Is GetType(String) OrElse GetType(T) Is GetType(Decimal) OrElse GetType(T) Is GetType(Date) Then
                Return If(IsDBNull(rs.Fields(0).Value), Nothing, CType(Convert.ChangeType(rs.Fields(0).Value, GetType(T)), T))
            End If
            Dim item As Object = Activator.CreateInstance(GetType(T))
            For i = 0 To rs.Fields.Count - 1
                Dim alvo = item, nomes = rs.Fields(i).Name.Split("."c)
                For Each nome In nomes.Take(nomes.Length - 1)
                    Dim filho = alvo.GetType.GetProperty(nome, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If filho.GetValue(alvo) Is Nothing Then filho.SetValue(alvo, Activator.CreateInstance(filho.PropertyType))
                    alvo = filho.GetValue(alvo)
                Next
                Dim propriedade = alvo.GetType.GetProperty(nomes.Last, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If propriedade Is Nothing OrElse IsDBNull(rs.Fields(i).Value) Then Continue For
                Dim tipo = If(Nullable.GetUnderlyingType(propriedade.PropertyType), propriedade.PropertyType)
                propriedade.SetValue(alvo, If(tipo.IsEnum, [Enum].ToObject(tipo, rs.Fields(i).Value), Convert.ChangeType(rs.Fields(i).Value, tipo)))
            Next
            Return item
        End Function
    End Class

End Namespace
