Imports Syncfusion.Windows.Forms.Tools

<Collection("Banco")>
Public Class PruebasComunicaciones
    Private ReadOnly b As Banco

    Public Sub New(banco As Banco)
        b = banco
    End Sub

    <Fact>
    Sub Conectar_SinPuertoAvisaYConPuertoAbreYCierra()
        ' A caption of "DESCONECTAR" means the port is open, and the same button toggles it, so
        ' this press makes the test start disconnected whatever the previous test left.
        If b.EnUI(Function() b.Form.btnConectarComs.Text) = "DESCONECTAR" Then b.Pulsar(b.Form.btnConectarComs)
        ' Pulsar clears Dialogos before clicking, so the assertion below sees only the dialogs
        ' raised by this press. They are answered OK because no answers are queued.
        b.EnUI(Sub() b.Form.cmbPuertoPC.SelectedIndex = -1)
        b.Pulsar(b.Form.btnConectarComs)
        Assert.Contains("Seleccione dos puertos COM válidos", b.Dialogos)
        Assert.False(b.EnUI(Function() b.Form.comPC.IsOpen))

        b.EnUI(Sub() b.Form.cmbPuertoPC.SelectedItem = Banco.PUERTO)
        b.Pulsar(b.Form.btnConectarComs)
        Assert.True(b.EnUI(Function() b.Form.comPC.IsOpen AndAlso b.Form.btnTestOn.Enabled))
        Assert.Contains(">> PUERTO PC (" & Banco.PUERTO & ") ABIERTO 38400bps", b.Log)

        ' The third press closes the port again and disables btnTestOn, so both must read False.
        b.Pulsar(b.Form.btnConectarComs)
        Assert.False(b.EnUI(Function() b.Form.comPC.IsOpen OrElse b.Form.btnTestOn.Enabled))
        Assert.Contains("CERRADO!", b.Log)
    End Sub

    <Fact>
    Sub Echo_ConYSinConexion()
        b.ModoTest()
        b.Pulsar(b.Form.btnEcho)
        Assert.EndsWith("La baliza esta en modo test", b.Log)

        ' ModoTest left the port open, so this press closes it and the echo that follows has no
        ' line to send on.
        b.Pulsar(b.Form.btnConectarComs)
        b.Pulsar(b.Form.btnEcho)
        Assert.Contains("No existe conexión con el destinatario.", b.Dialogos)
        Assert.EndsWith("Sin comunicaciones con la baliza", b.Log)
    End Sub

    <Fact>
    Sub DatosRecibidos_VistaEnBrutoYAnalisisDeLineas()
        b.ModoTest()
        ' With the raw view on and analysis off, the line shows as received and no analysis text
        ' such as "OLED DETECTADO" is added.
        b.EnUI(Sub()
                   b.Form.chkVerTodo.Checked = True
                   b.Form.chkProcesarRespuestas.Checked = False
               End Sub)
        b.Linea("OLED => FOUND")
        ' Lines reach the form asynchronously through the serial pump, so the check polls instead
        ' of reading the log at once.
        Assert.True(b.Esperar(Function() b.Form.rtbTestEnCurso.Text.Contains("OLED => FOUND")))
        Assert.DoesNotContain("OLED DETECTADO", b.Log)

        b.EnUI(Sub()
                   b.Form.chkVerTodo.Checked = False
                   b.Form.chkProcesarRespuestas.Checked = True
               End Sub)
        b.Linea("OLED => NOT FOUND")
        Assert.True(b.Esperar(Function() b.Form.rtbTestEnCurso.Text.Contains("OLED NO DETECTADO")))
        Assert.DoesNotContain("OLED => NOT FOUND", b.Log)

        ' Una línea y el comienzo de la siguiente llegan juntos: el comienzo se analiza una vez, completo.
        b.Bytes(Text.Encoding.ASCII.GetBytes("BATERIA => 3.5" & vbCrLf & "BATERIA => 3"))
        ' The second chunk completes "BATERIA => 3" into 3.7, and the assertion below checks that
        ' the partial value never produced a line of its own.
        b.Bytes(Text.Encoding.ASCII.GetBytes(".7" & vbCrLf))
        Assert.True(b.Esperar(Function() b.Form.rtbTestEnCurso.Text.Contains("TENSIÓN BATERIA: 3.7 v.")))
        Assert.DoesNotContain("TENSIÓN BATERIA: 3 v.", b.Log)
    End Sub

    <Fact>
    Sub ModoTest_ActivarDesactivarRestauraYConmutador()
        b.ModoTest()
        Assert.Contains("---> BALIZA EN MODO TEST OK <----", b.Log)
        Assert.True(b.EnUI(Function() b.Form.tabControlTEST.Enabled))

        ' Sets the DIPS caption and the toggle as if they were running, to show that btnTestOFF
        ' puts both back.
        b.EnUI(Sub()
                   b.Form.btnTestDips.Text = "Test DIPS OFF"
                   b.Form.tgbModoTest.ToggleState = ToggleButtonState.Active
               End Sub)
        b.Pulsar(b.Form.btnTestOFF)
        Assert.Contains("Test desactivado", b.Dialogos)
        Assert.False(b.EnUI(Function() b.Form.tabControlTEST.Enabled))
        Assert.Equal("Test DIPS ON", b.EnUI(Function() b.Form.btnTestDips.Text))
        Assert.Equal(ToggleButtonState.Inactive, b.EnUI(Function() b.Form.tgbModoTest.ToggleState))

        ' Clicking the toggle on its own turns test mode back on and raises its own dialog.
        b.Pulsar(b.Form.tgbModoTest)
        Assert.Equal(ToggleButtonState.Active, b.EnUI(Function() b.Form.tgbModoTest.ToggleState))
        Assert.Contains("Test activado", b.Dialogos)
    End Sub
End Class
