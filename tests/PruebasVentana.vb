Imports Test_B360

''' <summary>
''' The constructor receives the shared Banco from the "Banco" xUnit collection, so every test here
''' drives the same form, and checkbox changes made by one test remain for the next.
''' </summary>
<Collection("Banco")>
Public Class PruebasVentana
    Private ReadOnly b As Banco

    Public Sub New(banco As Banco)
        b = banco
    End Sub

    <Fact>
    Sub Arranque_ListaPuertosLeeAjustesYCargaLasConfiguraciones()
        Assert.True(b.EnUI(Function() b.Form.cmbPuertoPC.Items.Contains(Banco.PUERTO)))
        ' The year is expected as two digits, e.g. 2025 gives 25.
        Assert.Equal(CDec(Now.Year - 2000), b.AlArrancar("ano"))
        Assert.Equal(CDec(DateDiff(DateInterval.WeekOfYear, New Date(Now.Year, 1, 1), Now)), b.AlArrancar("semana"))
        Assert.Equal(7D, b.AlArrancar("version"))
        Assert.Equal(4321D, b.AlArrancar("numserie"))
        Dim basica As String = IO.File.ReadAllText("Test B360 basica.txt")
        ' Tramas must equal the basic file plus one trailing CRLF, while the ritmos text must
        ' match its file exactly.
        Assert.Equal(basica & vbCrLf, b.AlArrancar("tramas"))
        Assert.Equal(IO.File.ReadAllText("Test B360 ritmos.txt"), b.Form.mvarTextoRitmos)
    End Sub

    <Fact>
    Sub Configuracion_SeRehaceEnOrdenBasicaProRitmos()
        b.EnUI(Sub()
                   b.Form.chkConfRitmos.Checked = True
                   b.Form.chkConfBasica.Checked = False
                   b.Form.chkConfPro.Checked = True
               End Sub)
        ' With Basica off, Pro comes before Ritmos even though Ritmos was checked first, and each
        ' block ends in CRLF.
        Assert.Equal(b.Form.mvarTextoConfPro & vbCrLf & b.Form.mvarTextoRitmos & vbCrLf, b.EnUI(Function() b.Form.txtTramasConfiguracion.Text))
        b.EnUI(Sub() b.Form.chkConfBasica.Checked = True)
        ' Checking Basica puts it ahead of Pro. StartsWith leaves the rest of the text unchecked.
        Assert.StartsWith(b.Form.mvarTextoConfBasica & vbCrLf & b.Form.mvarTextoConfPro, b.EnUI(Function() b.Form.txtTramasConfiguracion.Text))
        ' Only Basica stays checked for later tests.
        b.EnUI(Sub()
                   b.Form.chkConfPro.Checked = False
                   b.Form.chkConfRitmos.Checked = False
               End Sub)
    End Sub

    <Fact>
    Sub BorrarRegistro_VaciaElLog()
        b.EnUI(Sub() b.Form.AppendTextoenColor(b.Form.rtbTestEnCurso, "algo", Color.Green))
        b.Pulsar(b.Form.lnkBorrarRTBtest)
        Assert.Equal("", b.Log)
    End Sub
End Class
