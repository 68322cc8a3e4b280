Imports System.Reflection

''' <summary>
''' Answers the message boxes a screen opens while the test waits on it. Under Mono MessageBox.Show
''' (and MsgBox) opens a modal MessageBoxForm that is listed in Application.OpenForms; its modal loop
''' still fires this timer, which notes each box as "caption: text" and closes it.
''' </summary>
Public NotInheritable Class Caixas
    Implements IDisposable

    Public ReadOnly Mensagens As New List(Of String)
    ''' <summary>Application.UseWaitCursor as each box stood open.</summary>
    Public ReadOnly Esperas As New List(Of Boolean)
    Private WithEvents Relogio As New Timer With {.Interval = 50}

    Public Sub New()
        Relogio.Start()
    End Sub

    Private Sub Responder(sender As Object, e As EventArgs) Handles Relogio.Tick
        For Each caixa In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList
            Dim texto = caixa.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(caixa)
            Mensagens.Add(caixa.Text & ": " & CStr(texto))
            Esperas.Add(Application.UseWaitCursor)
            caixa.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Relogio.Dispose()
    End Sub
End Class
