Imports Syncfusion.Windows.Forms.Tools

''' <summary>Un test por parte de la baliza (trabajos 8 a 24), del botón al resultado.</summary>
<Collection("Banco")>
Public Class PruebasPartes
    Private ReadOnly b As Banco
    Private ReadOnly f As Test_B360.frmMain

    Public Sub New(banco As Banco)
        b = banco
        f = banco.Form
        b.ModoTest()
        ' Analysis text appears only with chkProcesarRespuestas ticked, and a test in the same
        ' collection unticks it, so every test here sets it again.
        b.EnUI(Sub() f.chkProcesarRespuestas.Checked = True)
    End Sub

    ''' <summary>
    ''' Reads a control's caption through the form's UI thread, like every other control read on
    ''' this bench.
    ''' </summary>
    Private Function Texto(c As Control) As String
        Return b.EnUI(Function() c.Text)
    End Function

    <Fact>
    Sub GPS_LineasRTCYVeredicto()
        ' The first press starts the GPS test and flips the caption to OFF. The second press stops
        ' it and gives the verdict.
        b.Pulsar(f.btnGPSTestON_OFF)
        Assert.Equal("Test GPS OFF", Texto(f.btnGPSTestON_OFF))
        b.Linea("GPS=> CONFIGURACION OK")
        b.Linea("TIMEMARK")
        ' Two RTC readings one second apart form a clock that moves forward, and that turns
        ' pboxRTC green.
        b.Linea("Fecha rx: 2026-12-15 10:00:00")
        b.Linea("Fecha rx: 2026-12-15 10:00:01")
        b.Linea("FECHA UTC:10:00:01 Sat:7 QGPS:1 Lat:43.36 Long:-8.41")
        ' Waiting for the longitude from the fix line means that line has been analysed, so the
        ' satellite count from the same line can be read straight away.
        Assert.True(b.Esperar(Function() f.lblPosicionGPSLong.Text = "Longitud: -8.41"))
        Assert.Equal("Nº Sat:7", Texto(f.lblNumSatelites))
        Assert.Equal("verde", b.Marca(f.pboxRTC))
        ' While the GPS test is still running its mark stays red; the green verdict appears only
        ' when it is stopped.
        Assert.Equal("rojo", b.Marca(f.pboxGPS))
        b.Pulsar(f.btnGPSTestON_OFF)
        Assert.Equal("verde", b.Marca(f.pboxGPS))
        Assert.Equal("Test GPS ON", Texto(f.btnGPSTestON_OFF))
    End Sub

    <Fact>
    Sub PWM_EnviaElValorAlSoltar()
        b.EnUI(Sub() f.sldPWM.Value = 75)
        ' For a TrackBar, Pulsar raises OnMouseUp, so the value is sent as it would be when the
        ' slider is released; the frame ends with 75.
        b.Pulsar(f.sldPWM)
        b.Recibida("64 51 54 48 15 3 12 0 0 0 2 2 75")
        Assert.Contains("** LED: PWM BALIZA = 75% OK", b.Log)
        Assert.Equal("verde", b.Marca(f.pboxPWM))
    End Sub

    <Fact>
    Sub Temperatura_SinLecturaRojoConLecturaVerde()
        b.Pulsar(f.btnTestTemperatura)
        ' Turning the test on and off with no reading in between gives a red mark.
        b.Pulsar(f.btnTestTemperatura)
        Assert.Equal("rojo", b.Marca(f.pboxTemperatura))
        b.Pulsar(f.btnTestTemperatura)
        b.Linea("TEMPERATURA => 21.5")
        Assert.True(b.Esperar(Function() f.gauTemperatura.Value = "21.5"))
        Assert.Contains("Temperatura: 21.5", b.Log)
        b.Pulsar(f.btnTestTemperatura)
        Assert.Equal("verde", b.Marca(f.pboxTemperatura))
        Assert.Equal("Test TEMPERATURA ON", Texto(f.btnTestTemperatura))
    End Sub

    <Fact>
    Sub Fotocelula_LuxEnElIndicadorYVeredicto()
        b.Pulsar(f.btnTestFotocelulaON)
        b.Linea("LUX => 250")
        Assert.True(b.Esperar(Function() f.gauLux.Value = "250"))
        b.Pulsar(f.btnTestFotocelulaON)
        Assert.Equal("verde", b.Marca(f.pboxFotocelula))
        Assert.Equal("Test FOTOCÉLULA ON", Texto(f.btnTestFotocelulaON))
    End Sub

    <Fact>
    Sub Bluetooth_TestPotenciaVerbosoYSleep()
        b.Pulsar(f.btnTestBluetooth)
        b.Linea("BLUE => PING OK")
        b.Linea("BLUE => NAME OK")
        b.Linea("BLUE => MAC:0011AABBCCDD")
        ' The MAC box takes the text after "MAC:". The PING and NAME lines tick their own boxes,
        ' and together with the MAC they give the green mark.
        Assert.True(b.Esperar(Function() f.txtMAC.Text = "0011AABBCCDD"))
        Assert.True(b.EnUI(Function() f.chkBluePing.Checked AndAlso f.chkBlueCambiarNombre.Checked))
        Assert.Equal("verde", b.Marca(f.pboxBluetooth))

        ' Each press toggles the caption between "Power OFF" and "Power ON".
        b.Pulsar(f.btnBluePowerON_OFF)
        Assert.Equal("Power OFF", Texto(f.btnBluePowerON_OFF))
        b.Pulsar(f.btnBluePowerON_OFF)
        Assert.Equal("Power ON", Texto(f.btnBluePowerON_OFF))

        b.Pulsar(f.btnBlueModoVerboso_ONOFF)
        ' In verbose mode OK+CONN ticks the connected box and OK+LOST clears it.
        b.Linea("OK+CONN")
        Assert.True(b.Esperar(Function() f.chkBlueConectado.Checked))
        b.Linea("OK+LOST")
        Assert.True(b.Esperar(Function() Not f.chkBlueConectado.Checked))
        b.Pulsar(f.btnBlueModoVerboso_ONOFF)
        Assert.Equal("Modo Verboso ON", Texto(f.btnBlueModoVerboso_ONOFF))

        b.Pulsar(f.btnBlueModoSleep)
        b.Recibida("64 51 54 48 14 3 3 0 0 0 1 5")
        Assert.Contains("BLUETOOTH: SLEEP ON", b.Log)
    End Sub

    <Fact>
    Sub Display_LaRespuestaDelOperadorDecide()
        ' The display test asks the operator, and the queued Yes or No decides the mark.
        b.Pulsar(f.btnTestDisplay, DialogResult.Yes)
        Assert.Equal("verde", b.Marca(f.pboxDisplay))
        b.Pulsar(f.btnTestDisplay, DialogResult.No)
        Assert.Equal("rojo", b.Marca(f.pboxDisplay))
        ' Removing CR makes the ending check work whether lines end in CRLF or LF.
        Assert.EndsWith("** TEST DISPLAY: ERROR" & vbLf, b.Log.Replace(vbCr, ""))
    End Sub

    <Fact>
    Sub Bateria_AjusteYModoVerboso()
        b.EnUI(Sub() f.nudAjusteBateria.Value = 3.5D)
        b.Pulsar(f.btnTestAjustarBateria)
        ' The frame ends with the four bytes of 3.5 as a Single, in the byte order BitConverter
        ' gives on this machine.
        b.Recibida("64 51 54 48 18 3 11 0 0 0 5 2 " & String.Join(" ", BitConverter.GetBytes(3.5F)))
        Assert.Equal("verde", b.Marca(f.pboxAjusteBateria))

        b.Pulsar(f.btnBateriaModoVerbosoON_OFF)
        b.Linea("BATERIA => 3.76")
        b.Linea("BATERIA AD => 2048")
        Assert.True(b.Esperar(Function() f.lblBateriaValorAC.Text = "valor ADC =2048"))
        ' The line "BATERIA => 3.76" shows on the gauge as 3.8, with one decimal.
        Assert.Equal("3.8", b.EnUI(Function() f.gauBateria.Value))
        b.Pulsar(f.btnBateriaModoVerbosoON_OFF)
        Assert.Equal("verde", b.Marca(f.pboxTestBateria))
    End Sub

    <Fact>
    Sub Memoria_Verificada()
        b.Pulsar(f.btnTestMemoria)
        b.Recibida("64 51 54 48 14 3 10 0 0 0 1 0")
        Assert.Equal("verde", b.Marca(f.pboxTestMemoria))
    End Sub

    <Fact>
    Sub CorrienteLeds_AjusteYModoVerboso()
        b.EnUI(Sub() f.nudAjusteCorrienteLeds.Value = 350)
        b.Pulsar(f.btnTestAjusteCorrienteLeds)
        ' As with the battery adjustment, the frame ends with the Single bytes of the value typed,
        ' here 350.
        b.Recibida("64 51 54 48 18 3 12 0 0 0 5 5 " & String.Join(" ", BitConverter.GetBytes(350.0F)))
        Assert.Equal("verde", b.Marca(f.pboxAjusteLeds))
        b.Pulsar(f.btnTestCorriente_Leds)
        b.Linea("ILED => 120")
        Assert.True(b.Esperar(Function() f.gauCorrienteLeds.Value = "120"))
        b.Pulsar(f.btnTestCorriente_Leds)
        Assert.Equal("verde", b.Marca(f.pboxTestLeds))
    End Sub

    <Fact>
    Sub CorrientePanel_AjusteYModoVerboso()
        b.EnUI(Sub() f.nudAjusteCorrientePanel.Value = 500)
        b.Pulsar(f.btnTestAjusteCorrientePanel)
        b.Recibida("64 51 54 48 18 3 13 0 0 0 5 2 " & String.Join(" ", BitConverter.GetBytes(500.0F)))
        Assert.Equal("verde", b.Marca(f.pboxAjustePanel))
        b.Pulsar(f.btnTestCorrientePanel_ON_OFF)
        b.Linea("I PANEL => 80")
        b.Linea("PANEL AD => 1000")
        Assert.True(b.Esperar(Function() f.lblPanelValorADC.Text = "valor ADC =1000"))
        Assert.Equal("80", b.EnUI(Function() f.gauCorrientePanel.Value))
        b.Pulsar(f.btnTestCorrientePanel_ON_OFF)
        Assert.Equal("verde", b.Marca(f.pboxTestPanel))
    End Sub

    <Fact>
    Sub Dips_TresPrimerosEnOnDanVerde()
        ' Before any DIP line arrives the overall mark is red.
        b.Pulsar(f.btnTestDips)
        Assert.Equal("rojo", b.Marca(f.pboxDips))
        b.Linea("DIP 1 => ON")
        b.Linea("DIP 2 => ON")
        Assert.True(b.Esperar(Function() f.tgbDip2.ToggleState = ToggleButtonState.Active))
        ' Two of the three required DIPs ON still leaves the mark red.
        Assert.Equal("rojo", b.Marca(f.pboxDips))
        b.Linea("DIP 3 => ON")
        Assert.True(b.Esperar(Function() f.tgbDip3.ToggleState = ToggleButtonState.Active))
        ' Only a DIP that received an ON line turns green; DIP 4 received none and stays red.
        Assert.Equal("verde", b.Marca(f.pboxDip3))
        Assert.Equal("verde", b.Marca(f.pboxDips))
        Assert.Equal("rojo", b.Marca(f.pboxDip4))
        ' An OFF line returns its toggle to inactive.
        b.Linea("DIP 1 => OFF")
        Assert.True(b.Esperar(Function() f.tgbDip1.ToggleState = ToggleButtonState.Inactive))
        b.Pulsar(f.btnTestDips)
        Assert.Equal("Test DIPS ON", Texto(f.btnTestDips))
    End Sub

    <Fact>
    Sub IR_DosTeclasMuestranSuImagenYDanVerde()
        b.Pulsar(f.btnTestIRON_OFF)
        Assert.False(b.EnUI(Function() f.pboxTecla_5.Visible))
        ' La respuesta a la orden queda delante de la primera línea que llega: una línea vacía la despacha.
        b.Linea("")
        b.Linea("TECLA 5")
        Assert.True(b.Esperar(Function() f.pboxTecla_5.Visible))
        Assert.Equal("rojo", b.Marca(f.pboxIR))
        ' "TECLA 12" shows the POWER image, not key 1. A second distinct key turns pboxIR green,
        ' where one key alone left it red.
        b.Linea("TECLA 12")
        Assert.True(b.Esperar(Function() f.pboxTecla_POWER.Visible))
        Assert.False(b.EnUI(Function() f.pboxTecla_1.Visible))
        Assert.Equal("verde", b.Marca(f.pboxIR))
        b.Pulsar(f.btnTestIRON_OFF)
        Assert.Equal("Test IR ON", Texto(f.btnTestIRON_OFF))
    End Sub

    <Fact>
    Sub RTC_LecturaDeFecha()
        b.Pulsar(f.btnTestRTClecturaFecha)
        Assert.Contains("RTC Getdatetime: OK", b.Log)
        ' As in the IR test, an empty line lets the command's reply through before the date line.
        b.Linea("")
        b.Linea("Fecha => 15/12/2026 10:00:00")
        ' The text keeps the space that follows "=>" in the line.
        Assert.True(b.Esperar(Function() f.txtTestRTCDatetime.Text = " 15/12/2026 10:00:00"))
    End Sub

    <Fact>
    Sub VersionHW_SeEscribeSeLeeYSeRehusaParaSVM()
        b.EnUI(Sub()
                   f.nudVersionHardware.Value = 3
                   f.nudSubversionHW.Value = 2
               End Sub)
        ' The three answers are used in order by the dialogs the write opens; the last one, OK,
        ' closes the confirmation whose text is checked next.
        b.Pulsar(f.btnGrabarBaliza, DialogResult.Yes, DialogResult.No, DialogResult.OK)
        Assert.Contains("Cambios realizados correctamente", b.Dialogos)
        ' The written hardware version is also stored in the application settings.
        Assert.Equal(3, Global.Test_B360.My.MySettings.Default.VersionHw)
        b.EnUI(Sub()
                   ' Zeroing the fields first proves that the read below fills them from the
                   ' beacon.
                   f.nudVersionHardware.Value = 0
                   f.nudSubversionHW.Value = 0
               End Sub)
        b.Pulsar(f.btnLeerBaliza)
        Assert.Equal({3D, 2D, 123456D, 20D, 24D}, b.EnUI(Function() {f.nudVersionHardware.Value, f.nudSubversionHW.Value, f.nudNumSerie.Value, f.nudSemanaFabricacion.Value, f.nudAnoFabricacion.Value}))

        b.EnUI(Sub() f.chkDispositivoSVM.Checked = True)
        b.Pulsar(f.btnLeerBaliza, DialogResult.OK)
        ' The box is unticked before the assertion, so a failure cannot leave SVM mode on for the
        ' following tests.
        b.EnUI(Sub() f.chkDispositivoSVM.Checked = False)
        Assert.Contains("Opción no disponible para dispositivos svm", b.Dialogos)
    End Sub

    <Fact>
    Sub Configuracion_SeEscribeConRotacionYReintentaLasErroneas()
        ' The frames text is kept so it can be put back after this test rewrites it.
        Dim tramas As String = b.EnUI(Function() f.txtTramasConfiguracion.Text)
        b.EnUI(Sub() f.chkRotarOled.Checked = True)
        ' The default frames report three written. Ticking chkRotarOled adds the rotation frame,
        ' which is checked next.
        b.Pulsar(f.btnEscribirConfigBasica, DialogResult.Yes, DialogResult.No, DialogResult.OK)
        Assert.Contains("3 tramas escritas de forma correcta", b.Dialogos)
        b.Recibida("64 51 54 48 14 1 1 0 0 44 1 1")

        b.EnUI(Sub()
                   f.chkRotarOled.Checked = False
                   ' The text is a line starting with # plus one frame that the beacon does not
                   ' accept.
                   f.txtTramasConfiguracion.Text = "# una trama con CRC erróneo" & vbCrLf & "64, 51, 54, 48, 14, 1, 0, 0, 1, 0, 1, 7, 0, 0"
               End Sub)
        ' One more OK is queued than for the first write, for the error summary dialog.
        b.Pulsar(f.btnEscribirConfigBasica, DialogResult.Yes, DialogResult.No, DialogResult.OK, DialogResult.OK)
        b.EnUI(Sub() f.txtTramasConfiguracion.Text = tramas)
        Assert.Equal(5, Text.RegularExpressions.Regex.Matches(b.SalidaBaliza, "<- 64 51 54 48 14 1 0 0 1 0 1 7 0 0").Count)
        Assert.Contains("Se han producido 1 errores en la escritura", b.Dialogos)
        ' With rotation unticked, the rotation frame ends in 0.
        b.Recibida("64 51 54 48 14 1 1 0 0 44 1 0")
        Assert.Equal("ESCRIBIR CONFIGURACIÓN", Texto(f.btnEscribirConfigBasica))
    End Sub

    <Fact>
    Sub Configuracion_StopCancelaLaEscritura()
        Dim tramas As String = b.EnUI(Function() f.txtTramasConfiguracion.Text)
        ' Five copies give the write enough frames to be stopped part way through.
        b.EnUI(Sub() f.txtTramasConfiguracion.Text = String.Join(vbCrLf, Enumerable.Repeat("64, 51, 54, 48, 14, 1, 0, 0, 1, 0, 1, 7, 0, 0", 5)))
        b.Respuestas.Enqueue(DialogResult.Yes)
        b.Respuestas.Enqueue(DialogResult.No)
        ' BeginInvoke returns at once, so this thread can keep pressing Stop while the write runs.
        Dim escritura = f.BeginInvoke(Sub() f.btnEscribirConfigBasica.PerformClick())
        ' Stop is pressed every 100 ms until the cancel dialog has been answered or the handler
        ' has finished, so a click that lands before the write starts is not the only one.
        Do Until escritura.IsCompleted OrElse b.Dialogos.Contains("Proceso de conexión cancelado por el usuario.")
            f.BeginInvoke(Sub() f.btnStop.PerformClick())
            Threading.Thread.Sleep(100)
        Loop
        Assert.True(escritura.AsyncWaitHandle.WaitOne(30000))
        b.EnUI(Sub() f.txtTramasConfiguracion.Text = tramas)
        Assert.Contains("Proceso de conexión cancelado por el usuario.", b.Dialogos)
    End Sub

    <Fact>
    Sub GSM_4G_4GLP_EncendidoConPinLineasYApagado()
        b.EnUI(Sub() f.nudPin.Value = 1234)
        ' Two Yes answers are queued for the dialogs that the power-on opens.
        b.Pulsar(f.btnTestGSM_ON, DialogResult.Yes, DialogResult.Yes)
        ' The PIN 1234 travels as two bytes, high byte first: 4 × 256 + 210 = 1234, which are the
        ' frame's last two bytes.
        b.Recibida("64 51 54 48 16 3 14 0 0 0 3 1 4 210")
        Assert.True(b.EnUI(Function() f.chkGSM_Tension4v.Checked))
        b.Linea("Mensaje SMS enviado")
        b.Linea("Nueva llamada => 600123456")
        b.Linea("RED => REGISTRADO")
        b.Linea("QGSM => 18,99")
        ' The coverage label keeps the text after "=>" with its leading space, which gives the two
        ' spaces.
        Assert.True(b.Esperar(Function() f.lblGSM_Cobertura.Text = "Cobertura:  18,99"))
        Assert.True(b.EnUI(Function() f.chkGSM_SMSEnviado.Checked AndAlso f.chkGSM_lamadaRecibida.Checked))
        Assert.Contains("LLAMADA RECIBIDA DE:  600123456 OK", b.Log)
        b.Pulsar(f.btnTestGSM_OFF)
        Assert.EndsWith("GSM: TEST OFF", b.Log.TrimEnd())

        ' The 4G and 4G -LP- buttons follow the same steps as GSM; their frames differ from the
        ' GSM frame only in the seventh byte.
        b.Pulsar(f.btnTest4G_ON, DialogResult.Yes, DialogResult.Yes)
        b.Recibida("64 51 54 48 16 3 16 0 0 0 3 1 4 210")
        b.Pulsar(f.btnTest4G_OFF)
        b.Recibida("64 51 54 48 14 3 16 0 0 0 1 0")
        b.Pulsar(f.btnTest4G_LP_ON, DialogResult.Yes, DialogResult.Yes)
        b.Recibida("64 51 54 48 16 3 17 0 0 0 3 1 4 210")
        Assert.Contains("4G -LP-: TENSIÓN 4V OK", b.Log)
        b.Pulsar(f.btnTest4G_LP_OFF)
        Assert.EndsWith("4G -LP-: TEST OFF", b.Log.TrimEnd())
        ' Answering No here still sends the frame below, and the log's last entry stays the 4G
        ' -LP- off line.
        b.Pulsar(f.btnTestGSM_ON, DialogResult.No)
        b.Recibida("64 51 54 48 14 3 17 0 0 0 1 0")
        Assert.EndsWith("4G -LP-: TEST OFF", b.Log.TrimEnd())
    End Sub

    <Fact>
    Sub Iridium_ImeiYEntradas()
        b.Pulsar(f.btnTestIridium_ON, DialogResult.Yes)
        Assert.True(b.EnUI(Function() f.chkIridium_Tension5v.Checked))
        ' The empty line goes first, as in the IR test, so the command's reply does not hold back
        ' the IMEI line.
        b.Linea("")
        b.Linea("IMEI => 300234010000000")
        b.Linea("EXTERNA2 ON")
        Assert.True(b.Esperar(Function() f.txtImeiIridium.Text = "300234010000000" AndAlso f.tgbEntrada2.ToggleState = ToggleButtonState.Active))
        b.Linea("EXTERNA2 OFF")
        Assert.True(b.Esperar(Function() f.tgbEntrada2.ToggleState = ToggleButtonState.Inactive))
        b.Pulsar(f.btnTestIridium_OFF)
        Assert.EndsWith("IRIDIUM: TEST OFF", b.Log.TrimEnd())
    End Sub
End Class
