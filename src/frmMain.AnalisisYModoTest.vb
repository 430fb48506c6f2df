' Turns the text lines a device sends while in test mode into ticks, gauges, toggle states and
' coloured log entries on the main form, and drives that test mode from buttons that call modTest
' routines. AnalizarTestEnCurso is the entry point for each received line: it hops onto the UI
' thread, then checks the line against every known pattern and hands GPS status lines to
' Procesar_Trama_EstadoGPS. Two form fields carry state across lines: mvarAnteriorHora holds the
' last RTC timestamp seen, and mvarTeclasIRpulsadas counts IR key lines. The GPS button clears
' mvarAnteriorHora before the device starts sending dates, so the first date after a GPS test
' starts is taken only as a baseline.
Imports System.IO.Ports
Imports Syncfusion.Windows.Forms.Tools

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Each pattern check below is its own If, not an ElseIf chain, so a single received line can
    ''' update several controls. Controls are touched only on the UI thread.
    ''' </summary>
    Private Sub AnalizarTestEnCurso(recibido() As Byte, rxstr As String)
        ' An exception in any step silently abandons the checks still left for this line. The next
        ' line is processed from the top again.
        Try
            If Me.InvokeRequired Then 'si es otro Thread el que invoca el método, creamos el delegado.
                Dim d As New Delegado_AnalizarTestEncurso(AddressOf AnalizarTestEnCurso)
                ' BeginInvoke queues the same call on the UI thread and returns at once, so the
                ' receiving thread never waits for the form to update.
                Me.BeginInvoke(d, New Object() {recibido, rxstr})
            Else
                ' These two locals are reused by every "=> value" extraction below, each of which
                ' resets them before use.
                Dim mvarTexto1 As String = ""
                Dim mvarPos1 As Integer
                'GPS
                If rxstr.Contains("GPS=> CONFIGURACION OK") Then
                    ' A configuration acknowledgement means the GPS is both powered and talking,
                    ' so both checks are set together.
                    chkGPSTestComunicaciones.Checked = True
                    chkGPSAlimentacionON.Checked = True
                End If
                If rxstr.Contains("GPS=> ON") Then chkGPSAlimentacionON.Checked = True
                If rxstr.Contains("GPS=> OFF") Then chkGPSAlimentacionON.Checked = False

                If rxstr.Contains("TIMEMARK") Then chkGPSTimemark.Checked = True
                If rxstr.Contains("Fecha rx:") Then
                    chkGPSSincronizacionRTC.Checked = True
                    Dim mvarFecha As String = rxstr.Replace("Fecha rx: ", "")
                    ' Keeps the text before the first space and the text after the last space,
                    ' dropping any middle token; "X Y Z" becomes "X Z". IndexOf is 0-based while
                    ' Mid is 1-based, which is why the lengths line up. A line with no space gives
                    ' Mid a length of -1, which throws and ends processing of this line.
                    mvarFecha = Mid(mvarFecha, 1, mvarFecha.IndexOf(" ")) & " " & Mid(mvarFecha, mvarFecha.LastIndexOf(" ") + 2)
                    lblDatetimeRTC.Text = "Datetime RTC: " & mvarFecha
                    'Recibimos varias tramas de fechas, establecemos un control para mirar que no se nos pare: comparamos con la anterior recibida
                    Dim mvarFecharx As DateTime = DateTime.Parse(mvarFecha)
                    ' The first date after a GPS test starts has nothing to compare against, so it
                    ' is only stored.
                    If mvarAnteriorHora = "" Then
                        mvarAnteriorHora = mvarFecha
                    Else
                        Dim mvarFechaanterior As DateTime = DateTime.Parse(mvarAnteriorHora)
                        ' A later date than the previous one turns the RTC tick green, and an
                        ' earlier one turns it red. An identical date leaves the tick unchanged.
                        If mvarFecharx > mvarFechaanterior Then
                            '>0
                            pboxRTC.BackgroundImage = My.Resources.check_verde
                        ElseIf mvarFecharx <> mvarFechaanterior Then
                            ' <0: Se ha vuelto a activar el RTC: error de calibracion!!
                            pboxRTC.BackgroundImage = My.Resources.check_rojo
                            lblDatetimeRTC.Text = "Datetime RTC:" & mvarFecha
                        End If
                        ' The comparison always uses the date received just before this one, not
                        ' the first date.
                        mvarAnteriorHora = mvarFecha
                    End If
                End If

                If rxstr.Contains("RTC=> En hora") Then
                    chkGPSSincronizacionRTC.Checked = True
                    pboxRTC.BackgroundImage = My.Resources.check_verde
                End If

                ' Any of these markers sends the whole line to the token parser, which reads each
                ' space-separated "key:value" token it recognises.
                If rxstr.Contains("FECHA UTC:") Or rxstr.Contains("Sat:") Or rxstr.Contains("QGPS:") Or rxstr.Contains("Lat ") Or rxstr.Contains("Long ") Then
                    Procesar_Trama_EstadoGPS(rxstr)
                End If
                If rxstr.Contains("error RTC") Then pboxRTC.BackgroundImage = My.Resources.check_rojo

                'Bluetooth
                If rxstr.Contains("BLUE => PING OK") Then
                    AppendTextoenColor(rtbTestEnCurso, "BLUE: PING OK", modComunicaciones.COLOR_VERDE)
                    chkBluePing.Checked = True
                    If txtMAC.Text <> "" Then
                        pboxBluetooth.BackgroundImage = My.Resources.check_verde
                    End If
                End If
                ' The power button caption follows the power state the device reports, not the
                ' click itself.
                If rxstr.Contains("BLUE => POWER ON") Then
                    btnBluePowerON_OFF.Text = "Power OFF"
                End If
                If rxstr.Contains("BLUE => POWER OFF") Then
                    btnBluePowerON_OFF.Text = "Power ON"
                End If
                If rxstr.Contains("BLUE => NAME OK") Then chkBlueCambiarNombre.Checked = True

                'MAC address
                If rxstr.Contains("BLUE => MAC:") Then
                    mvarTexto1 = ""
                    ' InStrRev returns the 1-based position of the last colon, and +1 starts just
                    ' after it. For "BLUE => MAC:AABB" the colon is at 12, so Mid from 13 yields
                    ' "AABB".
                    mvarPos1 = InStrRev(rxstr, ":") + 1
                    mvarTexto1 = Mid(rxstr, mvarPos1)
                    txtMAC.Text = mvarTexto1
                    If chkBluePing.Checked Then
                        pboxBluetooth.BackgroundImage = My.Resources.check_verde
                    End If
                End If
                ' The connection check follows the connect and lost notifications, so it can flip
                ' back and forth during a test.
                If rxstr.Contains("OK+CONN") Then chkBlueConectado.Checked = True
                If rxstr.Contains("OK+LOST") Then chkBlueConectado.Checked = False


                'temperatura
                If rxstr.Contains("TEMPERATURA => ") Then
                    mvarTexto1 = ""
                    ' InStr gives the 1-based position of "=> " and +3 skips those three
                    ' characters. In "TEMPERATURA => 23" the arrow starts at 13, so the value is
                    ' read from 16, giving "23".
                    mvarPos1 = InStr(rxstr, "=> ") + 3
                    mvarTexto1 = Mid(rxstr, mvarPos1)
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "Temperatura: " & mvarTexto1, modComunicaciones.COLOR_VERDE)
                    ' The value text is assigned straight to the gauge and converted implicitly,
                    ' so non-numeric text throws and ends processing of this line.
                    gauTemperatura.Value = mvarTexto1
                End If
                'lux
                If rxstr.Contains("LUX => ") Then
                    mvarTexto1 = ""
                    mvarPos1 = InStr(rxstr, "=> ") + 3
                    mvarTexto1 = Mid(rxstr, mvarPos1)
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & mvarTexto1 & " lux", modComunicaciones.COLOR_VERDE)
                    gauLux.Value = mvarTexto1
                End If

                'oled
                If rxstr.Contains("OLED => FOUND") Then AppendTextoenColor(rtbTestEnCurso, "OLED DETECTADO", modComunicaciones.COLOR_VERDE)
                ' "OLED => NOT FOUND" does not contain "OLED => FOUND", so only one of these two
                ' messages is logged.
                If rxstr.Contains("OLED => NOT FOUND") Then AppendTextoenColor(rtbTestEnCurso, "OLED NO DETECTADO", modComunicaciones.COLOR_ROJO)

                'Dips
                If rxstr.Contains("DIP 1 => ON") Then
                    ' An ON report sets the toggle and turns the per-switch tick green. Nothing in
                    ' this method turns that tick back, so a later OFF only clears the toggle.
                    tgbDip1.ToggleState = ToggleButtonState.Active
                    pboxDip1.BackgroundImage = My.Resources.check_verde
                End If
                If rxstr.Contains("DIP 2 => ON") Then
                    tgbDip2.ToggleState = ToggleButtonState.Active
                    pboxDip2.BackgroundImage = My.Resources.check_verde
                End If
                If rxstr.Contains("DIP 3 => ON") Then
                    tgbDip3.ToggleState = ToggleButtonState.Active
                    pboxDip3.BackgroundImage = My.Resources.check_verde
                End If
                If rxstr.Contains("DIP 4 => ON") Then
                    tgbDip4.ToggleState = ToggleButtonState.Active
                    pboxDip4.BackgroundImage = My.Resources.check_verde
                End If
                If rxstr.Contains("DIP 1 => OFF") Then tgbDip1.ToggleState = ToggleButtonState.Inactive
                If rxstr.Contains("DIP 2 => OFF") Then tgbDip2.ToggleState = ToggleButtonState.Inactive
                If rxstr.Contains("DIP 3 => OFF") Then tgbDip3.ToggleState = ToggleButtonState.Inactive
                If rxstr.Contains("DIP 4 => OFF") Then tgbDip4.ToggleState = ToggleButtonState.Inactive
                ' The overall DIP tick needs only switches 1, 2 and 3 active at the same time;
                ' switch 4 is not part of the condition.
                If tgbDip1.ToggleState = ToggleButtonState.Active And tgbDip2.ToggleState = ToggleButtonState.Active And tgbDip3.ToggleState = ToggleButtonState.Active Then
                    pboxDips.BackgroundImage = My.Resources.check_verde
                End If

                'teclado
                If rxstr.Contains("TECLA 0") And rxstr.Length = "TECLA X".Length Then
                    ' The counter rises on every matching line, including repeats of the same key,
                    ' and this method never resets it.
                    pboxTecla_0.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 1") And rxstr.Length = "TECLA X".Length Then
                    pboxTecla_1.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 2") And rxstr.Length = "TECLA X".Length Then
                    pboxTecla_2.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 3") And rxstr.Length = "TECLA X".Length Then
                    pboxTecla_3.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 4") And rxstr.Length = "TECLA X".Length Then
                    pboxTecla_4.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 5") And rxstr.Length = "TECLA X".Length Then
                    pboxTecla_5.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 6") And rxstr.Length = "TECLA X".Length Then
                    pboxTecla_6.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 7") And rxstr.Length = "TECLA X".Length Then
                    pboxTecla_7.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 8") And rxstr.Length = "TECLA X".Length Then
                    pboxTecla_8.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 9") And rxstr.Length = "TECLA X".Length Then
                    pboxTecla_9.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 11") And rxstr.Length = "TECLA XX".Length Then
                    pboxTecla_A.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 15") And rxstr.Length = "TECLA XX".Length Then
                    pboxTecla_B.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 12") And rxstr.Length = "TECLA XX".Length Then
                    pboxTecla_POWER.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 13") And rxstr.Length = "TECLA XX".Length Then
                    pboxTecla_INFO.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 10") And rxstr.Length = "TECLA XX".Length Then
                    pboxTecla_OK.Visible = True : mvarTeclasIRpulsadas += 1
                End If


                If rxstr.Contains("TECLA 32") And rxstr.Length = "TECLA XX".Length Then
                    pboxTecla_UP.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 33") And rxstr.Length = "TECLA XX".Length Then
                    pboxTecla_DOWN.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 16") And rxstr.Length = "TECLA XX".Length Then
                    pboxTecla_DER.Visible = True : mvarTeclasIRpulsadas += 1
                End If
                If rxstr.Contains("TECLA 17") And rxstr.Length = "TECLA XX".Length Then
                    pboxTecla_IZQ.Visible = True : mvarTeclasIRpulsadas += 1
                End If

                ' Two key lines of any kind are enough for the IR tick; they need not be different
                ' keys.
                If mvarTeclasIRpulsadas >= 2 Then pboxIR.BackgroundImage = My.Resources.check_verde

                'bateria
                If rxstr.Contains("BATERIA => ") Then
                    mvarTexto1 = ""
                    mvarPos1 = InStr(rxstr, "=> ") + 3
                    mvarTexto1 = Mid(rxstr, mvarPos1)
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "TENSIÓN BATERIA: " & mvarTexto1 & " v.", modComunicaciones.COLOR_VERDE)
                    ' The raw text is logged before this test, so a non-numeric reading still
                    ' appears in the log but leaves the gauge unchanged.
                    If IsNumeric(mvarTexto1) Then
                        mvarTexto1 = modComunicaciones.CorreccionDecimal(mvarTexto1)
                        ' Rounds to one decimal, for example 3.87 becomes 3.9. The Decimal is
                        ' turned back into a string using the current culture.
                        mvarTexto1 = Math.Round(CDec(mvarTexto1), 1)
                        ' Any comma separator from that conversion is swapped for a point before
                        ' the value reaches the gauge.
                        gauBateria.Value = mvarTexto1.Replace(",", ".")
                    End If
                End If
                If rxstr.Contains("BATERIA AD => ") Then
                    mvarPos1 = InStr(rxstr, "=> ") + 3
                    mvarTexto1 = Mid(rxstr, mvarPos1)
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "VALOR ADC BATERIA: " & mvarTexto1, modComunicaciones.COLOR_VERDE)
                    ' "BATERIA => " does not occur inside "BATERIA AD => ", so a raw ADC line
                    ' updates only this label, not the voltage gauge.
                    lblBateriaValorAC.Text = "valor ADC =" & mvarTexto1
                End If

                'leds
                If rxstr.Contains("ILED => ") Then
                    mvarTexto1 = ""
                    mvarPos1 = InStr(rxstr, "=> ") + 3
                    mvarTexto1 = Mid(rxstr, mvarPos1)
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "CORRIENTE LED: " & mvarTexto1 & " mA.", modComunicaciones.COLOR_VERDE)
                    ' CInt rounds to the nearest integer, taking halves to the even neighbour, so
                    ' 12.5 mA shows as 12.
                    If IsNumeric(mvarTexto1) Then gauCorrienteLeds.Value = CInt(modComunicaciones.CorreccionDecimal(mvarTexto1))
                End If
                'panel solar
                If rxstr.Contains("I PANEL => ") Then
                    mvarTexto1 = ""
                    mvarPos1 = InStr(rxstr, "=> ") + 3
                    mvarTexto1 = Mid(rxstr, mvarPos1)
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "CORRIENTE PANEL: " & mvarTexto1 & " mA.", modComunicaciones.COLOR_VERDE)
                    ' Unlike the battery and LED values, the panel current goes to the gauge
                    ' without a numeric check, so bad text throws here.
                    gauCorrientePanel.Value = mvarTexto1
                End If
                If rxstr.Contains("PANEL AD => ") Then
                    mvarPos1 = InStr(rxstr, "=> ") + 3
                    mvarTexto1 = Mid(rxstr, mvarPos1)
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "VALOR ADC PANEL: " & mvarTexto1, modComunicaciones.COLOR_VERDE)
                    lblPanelValorADC.Text = "valor ADC =" & mvarTexto1
                End If

                'rtc datetime
                If rxstr.Contains("Fecha =>") Then txtTestRTCDatetime.Text = rxstr.Replace("Fecha =>", "")

                'GSM
                If rxstr.Contains("Mensaje SMS enviado") Then
                    chkGSM_SMSEnviado.Checked = True
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "SMS RESPUESTA A DESTINATARIO OK" & vbNewLine, modComunicaciones.COLOR_VERDE)
                End If
                If rxstr.Contains("Nueva llamada =>") Then
                    chkGSM_lamadaRecibida.Checked = True
                    ' The caller's number is whatever follows the marker on the line.
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "LLAMADA RECIBIDA DE: " & rxstr.Replace("Nueva llamada =>", "") & " OK", modComunicaciones.COLOR_VERDE)
                End If
                If rxstr.Contains("RED => ") Then AppendTextoenColor(rtbTestEnCurso, vbNewLine & rxstr & vbNewLine, modComunicaciones.COLOR_VERDE)
                If rxstr.Contains("QGSM =>") Then
                    ' Line feeds are stripped so the coverage value fits on one line in both the
                    ' log and the label.
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "Cobertura GSM: " & rxstr.Replace("QGSM =>", "").Replace(vbLf, "") & vbNewLine, modComunicaciones.COLOR_VERDE)
                    lblGSM_Cobertura.Text = "Cobertura: " & rxstr.Replace("QGSM =>", "").Replace(vbLf, "")
                End If

                ' The inactivity exit is only logged here; this branch leaves the test controls as
                ' they are.
                If rxstr.Contains("Salgo del modo test por inactividad") Then
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & " !! Salgo del modo test por inactividad", modComunicaciones.COLOR_ROJO)
                End If

                'ENTRADAS
                If rxstr.Contains("EXTERNA1 ON") Then
                    ' Each external input toggle mirrors the last ON or OFF report received for
                    ' that input.
                    tgbEntrada1.ToggleState = ToggleButtonState.Active
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "EXTERNA 1: ON" & vbNewLine, modComunicaciones.COLOR_VERDE)
                End If
                If rxstr.Contains("EXTERNA2 ON") Then
                    tgbEntrada2.ToggleState = ToggleButtonState.Active
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "EXTERNA 2: ON" & vbNewLine, modComunicaciones.COLOR_VERDE)
                End If
                If rxstr.Contains("EXTERNA3 ON") Then
                    tgbEntrada3.ToggleState = ToggleButtonState.Active
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "EXTERNA 3: ON" & vbNewLine, modComunicaciones.COLOR_VERDE)
                End If

                If rxstr.Contains("EXTERNA1 OFF") Then
                    tgbEntrada1.ToggleState = ToggleButtonState.Inactive
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "EXTERNA 1: OFF" & vbNewLine, modComunicaciones.COLOR_VERDE)
                End If
                If rxstr.Contains("EXTERNA2 OFF") Then
                    tgbEntrada2.ToggleState = ToggleButtonState.Inactive
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "EXTERNA 2: OFF" & vbNewLine, modComunicaciones.COLOR_VERDE)
                End If
                If rxstr.Contains("EXTERNA3 OFF") Then
                    tgbEntrada3.ToggleState = ToggleButtonState.Inactive
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "EXTERNA 3: OFF" & vbNewLine, modComunicaciones.COLOR_VERDE)
                End If
                ' The IMEI box gets the line with its marker removed.
                If rxstr.Contains("IMEI => ") Then txtImeiIridium.Text = rxstr.Replace("IMEI => ", "")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads a comma-separated position sentence whose field layout follows the NMEA GGA sentence:
    ''' field 1 is the time as hhmmss.ss, fields 2 to 5 are latitude ddmm.mmmm, N/S, longitude
    ''' dddmm.mmmm and E/W, field 6 is the fix quality and field 7 is the satellite count.
    ''' </summary>
    Private Sub Procesar_Trama_GGA(rxstrIn As String)
        Try
            Dim mvarCampos() As String = Split(rxstrIn, ",")
            ' At least eight fields are needed so that index 7 exists; shorter sentences are
            ' ignored.
            If mvarCampos.Length > 7 Then
                Dim mvarDatetime As String = mvarCampos(1)
                ' For a time field "123519.00", the slices are 1-2, 3-4 and 5 onward, giving
                ' "12:35:19.00".
                lblDatetimeUTC.Text = "Hora UTC (hh:mm:ss.ssss): " & Mid(mvarDatetime, 1, 2) & ":" & Mid(mvarDatetime, 3, 2) & ":" & Mid(mvarDatetime, 5, 7)
                ' When all four position fields are empty there is no fix, so the position label
                ' is cleared.
                If mvarCampos(2) = "" And mvarCampos(3) = "" And mvarCampos(4) = "" And mvarCampos(5) = "" Then
                    lblPosicionGPSLat.Text = ""
                Else
                    ' Latitude "4807.038" becomes 48 degrees and "07.038" minutes. Longitude uses
                    ' three degree digits, so "01131.000" becomes 11 degrees and "31.000" minutes;
                    ' CInt drops the leading zeros.
                    lblPosicionGPSLat.Text = "Posición GPS: " & CInt(Mid(mvarCampos(2), 1, 2)) & "º " & Mid(mvarCampos(2), 3, 7) & " " & mvarCampos(3) & ", " & CInt(Mid(mvarCampos(4), 1, 3)) & "º " & Mid(mvarCampos(4), 4, 7) & " " & mvarCampos(5)
                End If

                ' Non-numeric quality or satellite fields show as an empty value after the
                ' caption.
                lblCalidadGPS.Text = "Calidad GPS: " & IIf(IsNumeric(mvarCampos(6)), mvarCampos(6), "")
                lblNumSatelites.Text = "Nº satélites: " & IIf(IsNumeric(mvarCampos(7)), mvarCampos(7), "")
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The line is split on single spaces and every token is tested against all five keys. For
    ''' example, "Sat:7" shows as "Nº Sat:7", while UTC and quality tokens are shown exactly as
    ''' received.
    ''' </summary>
    Private Sub Procesar_Trama_EstadoGPS(rxstr As String)
        Try
            Dim datos() As String = Split(rxstr, " ")
            Dim i As Integer
            For i = 0 To datos.Length - 1
                If datos(i).Contains("UTC:") Then lblDatetimeUTC.Text = datos(i)
                If datos(i).Contains("Sat:") Then lblNumSatelites.Text = "Nº Sat:" & datos(i).Replace("Sat:", "")
                If datos(i).Contains("QGPS:") Then lblCalidadGPS.Text = datos(i)
                If datos(i).Contains("Lat:") Then lblPosicionGPSLat.Text = "Latitud: " & datos(i).Replace("Lat:", "")
                If datos(i).Contains("Long:") Then lblPosicionGPSLong.Text = "Longitud: " & datos(i).Replace("Long:", "")
            Next

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' This handler is wired to the test-mode toggle and to all four DIP toggles. Clicking any of
    ''' them asks for test activation whenever the test-mode toggle is active, and shows a message
    ''' only when activation reports success.
    ''' </summary>
    Private Sub tgbModoTest_Click(sender As Object, e As EventArgs) Handles tgbModoTest.Click, tgbDip1.Click, tgbDip2.Click, tgbDip4.Click, tgbDip3.Click
        Try
            If tgbModoTest.ToggleState = ToggleButtonState.Active Then
                If Test_Activar_Test() Then MsgBox("Test activado", MsgBoxStyle.Information, "")
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The result of the echo request decides whether the log shows that the device answered in
    ''' test mode or that it did not answer.
    ''' </summary>
    Private Sub btnEcho_Click(sender As Object, e As EventArgs) Handles btnEcho.Click
        If modTest.Test_Echo() Then
            AppendTextoenColor(rtbTestEnCurso, vbNewLine & "La baliza esta en modo test", modComunicaciones.COLOR_VERDE)
        Else
            AppendTextoenColor(rtbTestEnCurso, vbNewLine & "Sin comunicaciones con la baliza", modComunicaciones.COLOR_ROJO)
        End If
    End Sub

    Private Sub btnTestOn_Click(sender As Object, e As EventArgs) Handles btnTestOn.Click
        If modTest.Test_Activar_Test() Then
            AppendTextoenColor(rtbTestEnCurso, vbNewLine & "---> BALIZA EN MODO TEST OK <----", modComunicaciones.COLOR_VERDE)
            ' The test tabs are enabled only after activation succeeds; Restaurar_Controles
            ' disables them again.
            tabControlTEST.Enabled = True
        Else
            AppendTextoenColor(rtbTestEnCurso, vbNewLine & "---> BALIZA EN MODO TEST ERROR <----", modComunicaciones.COLOR_ROJO)
        End If
    End Sub

    Private Sub btnTestOFF_Click(sender As Object, e As EventArgs) Handles btnTestOFF.Click
        ' The controls are reset and the message shown only when deactivation succeeds. A failed
        ' request leaves the form unchanged and shows nothing.
        If modTest.Test_DESActivar_Test() Then
            Restaurar_Controles()
            MsgBox("Test desactivado", MsgBoxStyle.Information, "")
        End If
    End Sub

    ''' <summary>
    ''' Deja los controles de test como al arrancar: botones ON/OFF en su texto de inicio, modo test
    ''' inactivo y pestañas de test deshabilitadas.
    ''' </summary>
    Private Sub Restaurar_Controles()
        ' Handlers compare button captions to decide which way to act; btnGPSTestON_Click checks
        ' for exactly "Test GPS ON". Captions set here must match those strings.
        btnGPSTestON_OFF.Text = "Test GPS ON"
        btnTestTemperatura.Text = "Test TEMPERATURA ON"
        btnTestFotocelulaON.Text = "Test FOTOCÉLULA ON"
        btnBluePowerON_OFF.Text = "Power ON"
        btnBlueModoVerboso_ONOFF.Text = "Modo Verboso ON"
        btnBateriaModoVerbosoON_OFF.Text = "Test BATERÍA ON"
        btnTestCorriente_Leds.Text = "Test LEDS ON"
        btnTestCorrientePanel_ON_OFF.Text = "Test PANEL ON"
        btnTestDips.Text = "Test DIPS ON"
        btnTestIRON_OFF.Text = "Test IR ON"
        tgbModoTest.ToggleState = ToggleButtonState.Inactive
        tabControlTEST.Enabled = False
    End Sub


    ''' <summary>
    ''' The button caption is the state: "Test GPS ON" runs the power-on and GPS-on sequence, and
    ''' any other caption runs the evaluate-and-power-off branch.
    ''' </summary>
    Private Sub btnGPSTestON_Click(sender As Object, e As EventArgs) Handles btnGPSTestON_OFF.Click
        Try
            If btnGPSTestON_OFF.Text = "Test GPS ON" Then
                AppendTextoenColor(rtbTestEnCurso, vbNewLine & "  ** TEST GPS", modComunicaciones.COLOR_VERDE)
                ' Both ticks start red, and the RTC baseline is cleared so the first date line
                ' after this point is stored rather than compared.
                pboxGPS.BackgroundImage = My.Resources.check_rojo
                pboxRTC.BackgroundImage = My.Resources.check_rojo
                lblDatetimeRTC.Text = "Datetime RTC:"
                mvarAnteriorHora = ""
                If modTest.Test_GPS_Alimentacion_ON() Then
                    chkProcesarRespuestas.Checked = True
                    ' The four GPS checks are cleared only after power-on succeeds, so only
                    ' replies received in this run can set them again.
                    chkGPSAlimentacionON.Checked = False
                    chkGPSSincronizacionRTC.Checked = False
                    chkGPSTestComunicaciones.Checked = False
                    chkGPSTimemark.Checked = False
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "  ** ALIMENTACIÓN GPS ON: OK", modComunicaciones.COLOR_VERDE)
                    'Alimentación OK. Test de las comunicaciones con el GPS
                    If modTest.Test_GPS_ON() Then
                        AppendTextoenColor(rtbTestEnCurso, vbNewLine & vbNewLine & "  ** TEST GPS ON: OK", modComunicaciones.COLOR_VERDE)
                        ' The caption flips only when both power-on and GPS-on succeed. If either
                        ' fails, the next click repeats the whole start sequence.
                        btnGPSTestON_OFF.Text = "Test GPS OFF"
                    Else
                        AppendTextoenColor(rtbTestEnCurso, vbNewLine & "  ** TEST GPS ON: ERROR", modComunicaciones.COLOR_ROJO)
                    End If

                Else
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & "  ** ALIMENTACIÓN GPS ON: ERROR", modComunicaciones.COLOR_ROJO)
                End If
            Else
                ' Pasamos el SVM a standalone: Damos por bueno el GPS si ha salido bien el resto de pruebas
                If chkGPSAlimentacionON.Checked And chkGPSSincronizacionRTC.Checked And chkGPSTestComunicaciones.Checked And chkGPSTimemark.Checked And Not chkDispositivoSVM.Checked Then
                    pboxGPS.BackgroundImage = My.Resources.check_verde
                ElseIf chkGPSAlimentacionON.Checked And chkGPSSincronizacionRTC.Checked And chkGPSTestComunicaciones.Checked And chkDispositivoSVM.Checked Then
                    pboxGPS.BackgroundImage = My.Resources.check_verde
                End If
                ' The caption returns to "Test GPS ON" only when power-off succeeds. On failure,
                ' the next click evaluates and tries power-off again.
                If modTest.Test_GPS_Alimentacion_OFF() Then
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & " ** ALIMENTACIÓN GPS OFF: OK", modComunicaciones.COLOR_VERDE)
                    btnGPSTestON_OFF.Text = "Test GPS ON"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbNewLine & " ** ALIMENTACIÓN GPS OFF: ERROR", modComunicaciones.COLOR_ROJO)
                End If
            End If

        Catch ex As Exception
            ' After any exception the caption goes back to its start text, so the next click
            ' begins a fresh GPS test.
            btnGPSTestON_OFF.Text = "Test GPS ON"
            MsgBox("Error GPS Test: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
