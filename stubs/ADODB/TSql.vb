' Stand-in for SQL Server's dialect: rewrites only the T-SQL forms the project's SQL uses into
' MariaDB's. String literals are set aside first, so their text is never touched.
Imports System.Text.RegularExpressions

Public Module TSql
    Public Function Traduzir(sql As String) As String
        Dim literais As New List(Of String)
        Dim texto = Regex.Replace(sql, "'(?:[^']|'')*'", Function(m)
                                                              literais.Add(m.Value)
                                                              Return ChrW(1) & (literais.Count - 1) & ChrW(2)
                                                          End Function)
        Const Opcoes = RegexOptions.IgnoreCase
        texto = Regex.Replace(texto, "\bdbo\.", "", Opcoes)
        texto = Regex.Replace(texto, "\bWITH\s*\(\s*NOLOCK\s*\)", "", Opcoes)
        ' MariaDB takes names of at most 64 characters: the schema names the longer views with a
        ' shorter prefix.
        texto = Regex.Replace(texto, "\bSEL_EXPORTA_SPED_FISCAL_(\w{41,})\b", "SEL_SPED_$1", Opcoes)
        texto = Regex.Replace(texto, "\bISNULL\s*\(", "IFNULL(", Opcoes)
        texto = Regex.Replace(texto, "\bGETDATE\s*\(\s*\)", "NOW()", Opcoes)
        texto = Regex.Replace(texto, "\bCONVERT\s*\(\s*(DATE|DATETIME)\s*,\s*([^,()]+?)\s*,\s*102\s*\)", "CAST($2 AS $1)", Opcoes)
        texto = Regex.Replace(texto, "\bISDATE\s*\(([^()]+)\)", "(CAST($1 AS DATE) IS NOT NULL)", Opcoes)
        Dim top = Regex.Match(texto, "\bSELECT\s+TOP\s+(\d+)\s+", Opcoes)
        While top.Success
            ' LIMIT goes at the end of the SELECT: before the parenthesis that closes it, if any.
            Dim fim = top.Index + top.Length, nivel = 0
            While fim < texto.Length AndAlso Not (texto(fim) = ")"c AndAlso nivel = 0)
                If texto(fim) = "("c Then nivel += 1
                If texto(fim) = ")"c Then nivel -= 1
                fim += 1
            End While
            texto = texto.Substring(0, fim) & " LIMIT " & top.Groups(1).Value & texto.Substring(fim)
            texto = texto.Substring(0, top.Index) & "SELECT " & texto.Substring(top.Index + top.Length)
            top = Regex.Match(texto, "\bSELECT\s+TOP\s+(\d+)\s+", Opcoes)
        End While
        Return Regex.Replace(texto, ChrW(1) & "(\d+)" & ChrW(2), Function(m) literais(CInt(m.Groups(1).Value)))
    End Function
End Module
