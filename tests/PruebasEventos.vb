Imports Test_B360

''' <summary>Los manejadores de rotación, SMS del 4G -LP-, tipo de dispositivo, informe y test completo.</summary>
<Collection("Banco")>
Public Class PruebasEventos
    Private ReadOnly b As Banco
    Private ReadOnly f As frmMain

    Public Sub New(banco As Banco)
        b = banco
        f = banco.Form
        ' xUnit builds a new instance for each test, so ModoTest runs before every test here: each
        ' starts with the port open and the beacon in test mode.
        b.ModoTest()
    End Sub

    <Fact>
    Sub RotarDisplay_180Y0()
        b.Pulsar(f.btnRotarDisplay180)
        b.Recibida("64 51 54 48 14 1 1 0 0 44 1 1")
        ' TrimEnd drops any trailing line break so EndsWith compares the last entry itself.
        Assert.EndsWith("DISPLAY: ROTACIÓN 180º OK", b.Log.TrimEnd())
        b.Pulsar(f.btnRotarDisplay0)
        b.Recibida("64 51 54 48 14 1 1 0 0 44 1 0")
        Assert.EndsWith("DISPLAY: ROTACIÓN 0º OK", b.Log.TrimEnd())
    End Sub

    <Fact>
    Sub SMS4GLP_LlevaElNumeroEscrito()
        b.EnUI(Sub() f.nudTest4G_LP_TelfSMS.Value = 600123456)
        b.Pulsar(f.btnTest4G_LP_EnviarSMS)
        ' The last nine bytes of the frame, 6 0 0 1 2 3 4 5 6, are the digits of 600123456, one
        ' per byte.
        b.Recibida("64 51 54 48 24 3 17 0 0 0 11 2 9 6 0 0 1 2 3 4 5 6")
        Assert.EndsWith("4G -LP-: SMS ENVIADO A 600123456", b.Log.TrimEnd())
    End Sub

    <Fact>
    Sub DispositivoSVM_SeGuardaYOcultaElTimemarkTrasReiniciar()
        b.EnUI(Sub() f.tabControlTEST.SelectedTab = f.TabPage1)
        b.Pulsar(f.chkDispositivoSVM)
        ' A fresh MySettings instance loads from the stored settings, so this checks that the
        ' value was saved and not only held by Default.
        Assert.True(New Global.Test_B360.My.MySettings().DispositivoSVM)
        Assert.False(b.EnUI(Function() f.chkGPSTimemark.Visible))
        ' A second frmMain built on the UI thread stands for a restart, so it must pick up the
        ' saved choice when it loads.
        Dim otro As frmMain = b.EnUI(Function()
                                         Dim nuevo As New frmMain()
                                         nuevo.Show()
                                         Return nuevo
                                     End Function)
        Assert.True(b.EnUI(Function() otro.chkDispositivoSVM.Checked AndAlso Not otro.chkGPSTimemark.Visible))
        b.EnUI(Sub() otro.Close())
        ' Pressing again clears the setting, so later tests see the layout without SVM.
        b.Pulsar(f.chkDispositivoSVM)
        Assert.False(New Global.Test_B360.My.MySettings().DispositivoSVM)
        Assert.True(b.EnUI(Function() f.chkGPSTimemark.Visible))
    End Sub

    <Fact>
    Sub GuardarInforme_EscribeElLog()
        Dim ruta As String = IO.Path.Combine(IO.Path.GetTempPath(), "informe-test-b360.txt")
        ' Deleting the file first stops a report from an earlier run from satisfying the read
        ' below.
        IO.File.Delete(ruta)
        b.EnUI(Sub()
                   f.sfdInforme.FileName = ruta
                   f.AppendTextoenColor(f.rtbTestEnCurso, vbCrLf & "línea del informe", Color.Green)
               End Sub)
        ' The save dialog is modal, so the answering thread accepts it with OK, and it uses the
        ' file name set above.
        b.Pulsar(f.lnkGuardarInforme, DialogResult.OK)
        Assert.Contains("línea del informe", IO.File.ReadAllText(ruta))
    End Sub

    <Fact>
    Sub TestCompleto_CadaParteFijaSuMarcaConLasLineasRecibidas()
        ' All twelve marks are cleared first, so the final "verde" checks can only come from this
        ' run.
        Dim marcas As PictureBox() = {f.pboxGPS, f.pboxPWM, f.pboxTemperatura, f.pboxFotocelula, f.pboxBluetooth, f.pboxDisplay,
                                      f.pboxTestBateria, f.pboxTestMemoria, f.pboxTestLeds, f.pboxTestPanel, f.pboxDips, f.pboxIR}
        b.EnUI(Sub()
                   For Each marca In marcas
                       marca.BackgroundImage = Nothing
                   Next
                   f.txtTestRTCDatetime.Text = ""
               End Sub)
        ' The answer is queued before the click because the run opens its confirmation at once.
        ' Pulsar is not used because it would block until the whole run ends, and the test must
        ' feed lines meanwhile.
        b.Respuestas.Enqueue(DialogResult.Yes)
        Dim completo = f.BeginInvoke(Sub() f.btnIniciarTestCompleto.PerformClick())
        ' Each entry pairs a condition that shows a part has started with the lines the beacon
        ' sends for that part.
        Dim partes As New List(Of KeyValuePair(Of Func(Of Boolean), String())) From {
            Parte(Function() f.btnGPSTestON_OFF.Text = "Test GPS OFF", "GPS=> CONFIGURACION OK", "TIMEMARK", "RTC=> En hora"),
            Parte(Function() f.btnTestTemperatura.Text = "test TEMPERATURA OFF", "TEMPERATURA => 21.5"),
            Parte(Function() f.btnTestFotocelulaON.Text = "Test FOTOCÉLULA OFF", "LUX => 250"),
            Parte(Function() f.rtbTestEnCurso.Text.Contains("BLUETOOTH: TEST ON"), "BLUE => PING OK", "BLUE => MAC:0011AABBCCDD"),
            Parte(Function() f.btnBateriaModoVerbosoON_OFF.Text = "Test BATERÍA OFF", "BATERIA => 3.7"),
            Parte(Function() f.btnTestCorriente_Leds.Text = "Test LEDS OFF", "ILED => 100"),
            Parte(Function() f.btnTestCorrientePanel_ON_OFF.Text = "Test PANEL OFF", "I PANEL => 50"),
            Parte(Function() f.btnTestDips.Text = "Test DIPS OFF", "DIP 1 => ON", "DIP 2 => ON", "DIP 3 => ON"),
            Parte(Function() f.btnTestIRON_OFF.Text = "Test IR OFF", "TECLA 1", "TECLA 2")}
        For Each paso In partes
            ' Each part gets up to 20 seconds to start. Its lines are sent only then, after an
            ' empty line that lets the command's reply through first.
            Assert.True(b.Esperar(paso.Key, 20))
            b.Linea("")
            Array.ForEach(paso.Value, AddressOf b.Linea)
        Next
        Assert.True(completo.AsyncWaitHandle.WaitOne(30000))
        Assert.EndsWith("** TEST COMPLETO FINALIZADO **", b.Log.TrimEnd())
        ' Every one of the twelve marks must end green.
        Assert.All(marcas, Sub(marca) Assert.Equal("verde", b.Marca(marca)))
    End Sub

    Private Function Parte(activa As Func(Of Boolean), ParamArray lineas() As String) As KeyValuePair(Of Func(Of Boolean), String())
        Return New KeyValuePair(Of Func(Of Boolean), String())(activa, lineas)
    End Function
End Class
