Imports System.Globalization
Imports System.Reflection
Imports Test_B360

''' <summary>Las reglas de las que dependen los trabajos: CRC, filtrado de tramas, respuestas y análisis de líneas.</summary>
<Collection("Banco")>
Public Class PruebasReglas
    Private ReadOnly b As Banco
    Private ReadOnly f As frmMain
    ' Petición de modo test y su respuesta correcta, tal como salen y llegan por la línea.
    Private ReadOnly mPeticion As Byte() = {64, 51, 54, 48, 14, 3, 1, 0, 0, 0, 1, 1, 149, 82}
    Private ReadOnly mRespuesta As Byte() = {35, 51, 54, 48, 13, 3, 1, 0, 0, 0, 1, 214, 14}

    Public Sub New(banco As Banco)
        b = banco
        f = banco.Form
    End Sub

    ''' <summary>
    ''' Calls the private AnalizarTestEnCurso on the UI thread with no bytes and the given line, so
    ''' the analysis rules run without the serial line.
    ''' </summary>
    Private Sub Analizar(linea As String)
        b.EnUI(Sub() GetType(frmMain).GetMethod("AnalizarTestEnCurso", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, {New Byte() {}, linea}))
    End Sub

    <Fact>
    Sub CRC16_ModbusPrimeroElByteAlto()
        ' 0x4B37 is the CRC-16/MODBUS check value for "123456789". The second argument is the last
        ' index covered, so 8 covers all nine bytes.
        Assert.Equal(CUShort(&H4B37), CalcularCRC16(Text.Encoding.ASCII.GetBytes("123456789"), 8, False))
        Dim trama As Byte() = mPeticion.Take(12).Concat({0, 0}).ToArray()
        ' With True, the CRC goes into the two bytes after that index, high byte first: covering
        ' indexes 0 to 11 fills positions 12 and 13 with 149 and 82.
        CalcularCRC16(trama, trama.Length - 3, True)
        Assert.Equal(mPeticion, trama)
        Dim corta As Byte() = {1, 2, 3}
        ' A last index of 0 leaves a short array unchanged.
        CalcularCRC16(corta, 0, True)
        Assert.Equal(New Byte() {1, 2, 3}, corta)
        ' An index past the end gives the same CRC as the last real index, 2.
        Assert.Equal(CalcularCRC16(corta, 2, False), CalcularCRC16(corta, 10, False))

        ' Verification reads the last two bytes. Changing byte 10 breaks it, and a one-byte array
        ' returns False instead of throwing.
        Assert.True(VerificarCRC16(mRespuesta))
        Dim alterada As Byte() = mRespuesta.ToArray()
        alterada(10) = 0
        Assert.False(VerificarCRC16(alterada))
        Assert.False(VerificarCRC16({35}))
    End Sub

    <Fact>
    Sub FiltrarTrama_QuitaBasuraYRechazaLaQueNoEsLaRespuesta()
        Dim ok As Boolean
        ' The CR LF before the frame start is dropped, and the exact response comes back with ok
        ' set.
        Assert.Equal(mRespuesta, FiltrarInicioTrama_VerificarTrama(New Byte() {13, 10}.Concat(mRespuesta).ToArray(), mPeticion, ok))
        Assert.True(ok)

        Dim otra As Byte() = mPeticion.ToArray()
        otra(6) = 2
        ' A valid response to a different request (byte 6 changed) is discarded, and only the
        ' bytes after it, 7 and 8, remain.
        Assert.Equal(New Byte() {7, 8}, FiltrarInicioTrama_VerificarTrama(mRespuesta.Concat({7, 8}).ToArray(), otra, ok))
        Assert.False(ok)

        Dim mala As Byte() = mRespuesta.ToArray()
        mala(12) = 0
        ' A wrong CRC byte also leaves ok False.
        FiltrarInicioTrama_VerificarTrama(mala, mPeticion, ok)
        Assert.False(ok)

        ' An incomplete response loses the garbage in front of it but is kept, so later bytes can
        ' complete it.
        Assert.Equal(mRespuesta.Take(8), FiltrarInicioTrama_VerificarTrama(New Byte() {1, 2}.Concat(mRespuesta.Take(8)).ToArray(), mPeticion, ok))
        Assert.False(ok)
        Dim basura As Byte() = {1, 2, 3}
        ' When no frame start is found, the same array instance comes back.
        Assert.Same(basura, FiltrarInicioTrama_VerificarTrama(basura, mPeticion, ok))
    End Sub

    <Fact>
    Sub Respuesta_SoloElResultadoUnoEsCorrecto()
        ' Byte 10 holds the result: 1 is correct and RESPUESTA_OCUPADA is not. An array that ends
        ' before byte 10, or Nothing, gives False.
        Assert.True(f.Procesar_Trama_Respuesta(mRespuesta))
        Dim ocupada As Byte() = mRespuesta.ToArray()
        ocupada(10) = RESPUESTA_OCUPADA
        Assert.False(f.Procesar_Trama_Respuesta(ocupada))
        Assert.False(f.Procesar_Trama_Respuesta(mRespuesta.Take(10).ToArray()))
        Assert.False(f.Procesar_Trama_Respuesta(Nothing))
    End Sub

    <Fact>
    Sub EnviarTrama_RespuestaVerificadaOSinRespuestaAlAcabarElTiempo()
        ' Sending needs the port open, and ModoTest opens it.
        b.ModoTest()
        Dim inicio As Date = Now
        ' Una trama que la baliza no contesta (longitud menor que una trama).
        Assert.Null(b.EnUI(Function() EnviarTrama_EsperarRespuesta({64, 51, 54, 48, 5, 0}, 500)))
        ' With no reply, the call waits its full 500 ms before returning Nothing.
        Assert.True((Now - inicio).TotalMilliseconds >= 500)
        ' Una respuesta incompleta no vale como respuesta al acabar el tiempo.
        Dim espera As IAsyncResult = f.BeginInvoke(New Func(Of Byte())(Function() EnviarTrama_EsperarRespuesta({64, 51, 54, 48, 5, 0}, 1000)))
        ' The wait was started with BeginInvoke, so this thread can write the first 8 response
        ' bytes 300 ms into it.
        Threading.Thread.Sleep(300)
        b.Bytes(mRespuesta.Take(8).ToArray())
        Assert.Null(f.EndInvoke(espera))
        ' Una respuesta verificada acaba la espera antes de su tiempo.
        inicio = Now
        Assert.Equal(mRespuesta, b.EnUI(Function() EnviarTrama_EsperarRespuesta(mPeticion, 2000)))
        ' A verified response ends the wait well under its 2000 ms limit.
        Assert.True((Now - inicio).TotalMilliseconds < 1500)
    End Sub

    <Fact>
    Sub Analisis_TeclasPorLongitudExacta()
        b.EnUI(Sub()
                   f.tabControlTEST.SelectedTab = f.tabVarios
                   f.pboxTecla_1.Visible = False
                   f.pboxTecla_A.Visible = False
                   f.pboxTecla_5.Visible = False
               End Sub)
        ' "TECLA 11" shows key A and not key 1, because keys match on the whole line length and
        ' not on a prefix.
        Analizar("TECLA 11")
        ' With a leading LF the line is 8 characters instead of the 7 of "TECLA 5", so no key
        ' image appears.
        Analizar(vbLf & "TECLA 5")
        Assert.True(b.EnUI(Function() f.pboxTecla_A.Visible))
        Assert.False(b.EnUI(Function() f.pboxTecla_1.Visible OrElse f.pboxTecla_5.Visible))
    End Sub

    <Fact>
    Sub Analisis_RelojQueRetrocedeOFallaEsRojo()
        ' Clearing the previous time means the first reading has nothing to be compared against.
        b.EnUI(Sub() f.mvarAnteriorHora = "")
        Analizar("Fecha rx: 2026-12-15 10:00:05")
        Analizar("Fecha rx: 2026-12-15 10:00:06")
        Assert.Equal("verde", b.Marca(f.pboxRTC))
        ' A time earlier than the previous reading turns the mark red.
        Analizar("Fecha rx: 2026-12-15 10:00:01")
        Assert.Equal("rojo", b.Marca(f.pboxRTC))
        Analizar("RTC=> En hora")
        Assert.Equal("verde", b.Marca(f.pboxRTC))
        ' "RTC=> En hora" alone gives green; the same line with ", error RTC" gives red.
        Analizar("RTC=> En hora, error RTC")
        Assert.Equal("rojo", b.Marca(f.pboxRTC))
    End Sub

    <Fact>
    Sub Analisis_BluetoothVerdeConPingYMac()
        b.EnUI(Sub()
                   f.chkBluePing.Checked = False
                   f.txtMAC.Text = ""
                   f.pboxBluetooth.BackgroundImage = Nothing
               End Sub)
        ' The MAC alone sets no mark; the ping that follows turns it green.
        Analizar("BLUE => MAC:AABBCCDDEEFF")
        Assert.Equal("", b.Marca(f.pboxBluetooth))
        Analizar("BLUE => PING OK")
        Assert.Equal("verde", b.Marca(f.pboxBluetooth))
    End Sub

    <Fact>
    Sub Analisis_BateriaNoNumericaNoMueveElIndicador()
        b.EnUI(Sub() f.gauBateria.Value = 0)
        ' A non-numeric value leaves the gauge at 0 but still appears in the log.
        Analizar("BATERIA => ---")
        Assert.Equal("0", b.EnUI(Function() f.gauBateria.Value))
        Assert.Contains("TENSIÓN BATERIA: --- v.", b.Log)
    End Sub

    <Fact>
    Sub CorreccionDecimal_AlSeparadorLocal()
        ' The current culture is saved and restored in Finally, so later tests on this thread are
        ' not affected.
        Dim cultura As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
            ' Under es-ES both separators become a comma; under the invariant culture a comma
            ' becomes a dot.
            Assert.Equal("3,5", CorreccionDecimal("3.5"))
            Assert.Equal("3,5", CorreccionDecimal("3,5"))
            Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            Assert.Equal("3.5", CorreccionDecimal("3,5"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub
End Class
