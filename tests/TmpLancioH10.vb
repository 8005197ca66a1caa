Imports Configurazioni
Imports Xunit
Public Class TmpLancioH10
    <Theory>
    <InlineData(83)>
    <InlineData(763)>
    <InlineData(17)>
    Public Sub Apri(c As Integer)
        Dim cfg = ConfigurazioniTests.NuovaConfigurazione()
        Using New ChiudiDialoghi()
            Call New Licenza With {.ConfigurazioniSoftware = cfg}.ControllaLicenza()
        End Using
        Dim Visti As New List(Of String)
        Using frm As New Avvio.Avvio With {.ConfigurazioniSoftware = cfg}, d As New ChiudiDialoghi()
            frm.Show()
            Application.DoEvents()
            d.AltroDialogo = Sub(f)
                                 If Visti.Contains(f.GetType.Name & f.GetHashCode) Then Return
                                 Visti.Add(f.GetType.Name & f.GetHashCode)
                                 IO.File.AppendAllText("/tmp/h10/log", c & " seen " & f.GetType.Name & vbLf)
                                 If TypeOf f Is Global.Opzioni.Parametri Then
                                     f.BeginInvoke(New MethodInvoker(Sub() ArchiviTests.Campo(Of MyButton)(f, "btnOK").PerformClick()))
                                 Else
                                     f.BeginInvoke(New MethodInvoker(Sub() ArchiviTests.Barra(f).MenuBarTab.Buttons.Last().PerformClick()))
                                 End If
                             End Sub
            ArchiviTests.Premi(frm, c)
            IO.File.AppendAllText("/tmp/h10/log", c & " returned" & vbLf)
            Assert.Equal(1, Visti.Count)
            frm.Close()
        End Using
    End Sub
End Class
