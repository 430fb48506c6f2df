' Runs the device's hardware tests from this form's buttons, slider and numeric fields, and logs
' each outcome as colored text in rtbTestEnCurso through AppendTextoenColor. Each handler calls a
' Test_* function, treats its Boolean result as success or failure, and writes a green or red log
' line; some handlers also set a green or red check image. Start/stop tests keep their state only
' in the button caption: the exact ON caption selects the start branch, and the caption changes
' only when the command succeeds. A successful start also ticks chkProcesarRespuestas. Several
' stop branches judge the test by whether a gauge, reset to zero at start, has since moved.
Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Appends texto to the end of control and colors only the appended run. When called off the UI
    ''' thread, it reposts itself with the same three arguments through BeginInvoke and returns.
    ''' Because BeginInvoke is asynchronous, the text appears later, but calls posted in sequence
    ''' keep their order in the log.
    ''' </summary>
    Public Sub AppendTextoenColor(control As RichTextBox, texto As String, color As Color)
        Try
            ' InvokeRequired is read on the form, not on control, so this relies on control having
            ' been created on the form's thread.
            If Me.InvokeRequired Then
                Dim d As New Delegado_AppendTextoenColor(AddressOf AppendTextoenColor)
                Me.BeginInvoke(d, New Object() {control, texto, color})
            Else
                ' The old length is captured before appending because it becomes the start of the
                ' appended run. For example, a box holding 10 characters that receives "abc" gets
                ' SelectionStart 10 and SelectionLength 3, so only those three characters change
                ' color.
                Dim inicio As Integer = control.TextLength
                control.AppendText(texto)
                control.SelectionStart = inicio
                control.SelectionLength = texto.Length
                control.SelectionColor = color
                ' The caret sits at the start of the selected new text, so the view scrolls to it.
                ' Refresh then repaints at once, so the line shows even while the calling handler
                ' keeps the UI thread busy with its next blocking test call.
                control.ScrollToCaret()
                control.Refresh()
            End If
        Catch ex As Exception
            ' Err.Description holds the same message as ex here, because it reflects the exception
            ' just caught.
            MsgBox("Error en appendtextoenColor: " & Err.Description, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub lnkBorrarRTBtest_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkBorrarRTBtest.LinkClicked
        ' Only the log is cleared; no test state, caption or check image is reset.
        rtbTestEnCurso.Clear()

    End Sub
#Region "-------------------------------------- Tests   ------------------------------------------"

    Private Sub sldPWM_ValueChanged(sender As Object, e As EventArgs) Handles sldPWM.ValueChanged
        ' The label follows every slider step, but no command is sent from here.
        lblValorPWM.Text = "PWM = " & sldPWM.Value & "%"
    End Sub

    ''' <summary>
    ''' The command is sent only here, not on ValueChanged, so a drag sends one value when released
    ''' instead of one per step. The handler reads neither argument, which lets the KeyUp handler
    ''' pass Nothing.
    ''' </summary>
    Private Sub sldPWM_MouseUp(sender As Object, e As MouseEventArgs) Handles sldPWM.MouseUp
        Try

            ' CByte converts the slider value to the byte the command takes. A value outside 0 to
            ' 255 would throw OverflowException, which lands in the Catch below.
            If Test_Led_PWMx(CByte(sldPWM.Value)) = True Then
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "** LED: PWM BALIZA = " & sldPWM.Value & "% OK", COLOR_VERDE)
                ' The label is rewritten only on success. The icon turns green on success, while a
                ' failure leaves whatever image was there before.
                lblValorPWM.Text = "PWM = " & sldPWM.Value & "%"
                pboxPWM.BackgroundImage = My.Resources.check_verde
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "** LED: PWM BALIZA = " & sldPWM.Value & "% ERROR", COLOR_ROJO)
            End If

            Exit Sub
        Catch ex As Exception
            MsgBox("Error en :" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub sldPWM_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles sldPWM.KeyUp
        ' On KeyUp the slider has already applied the step, so the new value is sent. KeyData
        ' includes modifier flags, so Shift+Left or Ctrl+Right do not match and send nothing.
        If e.KeyData = Keys.Left Or e.KeyData = Keys.Right Then
            sldPWM_MouseUp(Nothing, Nothing)
        End If

    End Sub
    ''' <summary>
    ''' Toggles the temperature test. The caption decides whether to start or stop, and it is
    ''' compared case-sensitively against the exact ON text.
    ''' </summary>
    Private Sub btnTestTemperatura_Click(sender As Object, e As EventArgs) Handles btnTestTemperatura.Click
        Try
            If btnTestTemperatura.Text = "Test TEMPERATURA ON" Then

                ' On start, the icon goes red and the gauge goes to zero, so a stop can later tell
                ' whether any reading arrived in between.
                pboxTemperatura.BackgroundImage = My.Resources.check_rojo
                gauTemperatura.Value = 0
                If Test_Temperatura(True) = True Then
                    ' Ticked only after a successful start; nothing in this file unticks it.
                    chkProcesarRespuestas.Checked = True
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST TEMPERATURA ON: OK" & vbCrLf, COLOR_VERDE)
                    ' The caption is switched only on success, so a failed start leaves the ON
                    ' caption and the next click retries the start. Any caption other than the
                    ' exact ON text, including this one, takes the stop branch.
                    btnTestTemperatura.Text = "test TEMPERATURA OFF"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST TEMPERATURA ON: ERROR" & vbCrLf, COLOR_ROJO)
                End If
            Else
                ' The gauge is judged before the stop command is sent. The icon turns green if the
                ' gauge left zero, even if stopping then fails; otherwise it stays red from the
                ' start step.
                If gauTemperatura.Value <> 0 Then
                    pboxTemperatura.BackgroundImage = My.Resources.check_verde
                End If
                If Test_Temperatura(False) = True Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST TEMPERATURA OFF: OK" & vbCrLf, COLOR_VERDE)
                    btnTestTemperatura.Text = "Test TEMPERATURA ON"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST TEMPERATURA OFF: ERROR", COLOR_ROJO)
                End If
            End If

        Catch ex As Exception
            ' Any exception puts the caption back to ON, so the next click attempts a start again,
            ' whatever the device's actual state.
            btnTestTemperatura.Text = "Test TEMPERATURA ON"
            MsgBox("Error en :" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The photocell toggle follows the same pattern as the temperature test: the caption is the
    ''' state, gauLux plays the role of the gauge, and the icon is set before the stop command.
    ''' </summary>
    Private Sub btnTestFotocelulaON_Click(sender As Object, e As EventArgs) Handles btnTestFotocelulaON.Click
        Try
            If btnTestFotocelulaON.Text = ("Test FOTOCÉLULA ON") Then
                pboxFotocelula.BackgroundImage = My.Resources.check_rojo
                gauLux.Value = 0
                ' On failure the caption stays at the ON text, so the next click retries the start
                ' rather than sending a stop.
                If Test_Fotocelula_Activado(True) = True Then
                    chkProcesarRespuestas.Checked = True
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST FOTOCELULA LUX ON: OK" & vbCrLf, COLOR_VERDE)
                    btnTestFotocelulaON.Text = "Test FOTOCÉLULA OFF"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST FOTOCELULA LUX ON: ERROR", COLOR_ROJO)
                End If
            Else
                If gauLux.Value <> 0 Then
                    pboxFotocelula.BackgroundImage = My.Resources.check_verde
                End If

                If Test_Fotocelula_Activado(False) = True Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST FOTOCELULA LUX OFF: OK" & vbCrLf, COLOR_VERDE)
                    btnTestFotocelulaON.Text = "Test FOTOCÉLULA ON"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST FOTOCELULA LUX OFF: ERROR", COLOR_ROJO)
                End If
            End If

        Catch ex As Exception
            ' Resets the caption to the ON text so the toggle restarts from the start branch after
            ' an error.
            btnTestFotocelulaON.Text = "Test FOTOCÉLULA ON"
            MsgBox("Error en test fotocélula:" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A one-shot Bluetooth test with no caption state. Each click repeats the same call.
    ''' </summary>
    Private Sub btnTestBluetooth_Click(sender As Object, e As EventArgs) Handles btnTestBluetooth.Click
        Try
            ' The ping and rename boxes and the MAC field are cleared before the test runs, so
            ' values left from an earlier run do not remain on screen.
            chkBlueCambiarNombre.Checked = False
            chkBluePing.Checked = False
            txtMAC.Text = ""

            If Test_Bluetooth_General() = True Then
                chkProcesarRespuestas.Checked = True
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: TEST ON" & vbCrLf, COLOR_VERDE)
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: TEST ERROR", COLOR_ROJO)
            End If

        Catch ex As Exception
            MsgBox("Error en test bluetooth:" & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Toggles Bluetooth power using the caption as its state. Unlike the test toggles, a
    ''' successful power-on does not tick chkProcesarRespuestas.
    ''' </summary>
    Private Sub btnBluePowerON_OFF_Click(sender As Object, e As EventArgs) Handles btnBluePowerON_OFF.Click
        Try
            If btnBluePowerON_OFF.Text = "Power ON" Then
                If Test_Bluetooth_Power(True) = True Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: POWER ON" & vbCrLf, COLOR_VERDE)
                    btnBluePowerON_OFF.Text = "Power OFF"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: POWER ON ERROR", COLOR_ROJO)
                End If
            Else
                If Test_Bluetooth_Power(False) = True Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: POWER OFF" & vbCrLf, COLOR_VERDE)
                    btnBluePowerON_OFF.Text = "Power ON"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: POWER OFF ERROR", COLOR_ROJO)
                End If
            End If

        Catch ex As Exception
            MsgBox("Error en test bluetooth:" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Toggles Bluetooth verbose mode. chkProcesarRespuestas is ticked only when turning the mode
    ''' on succeeds.
    ''' </summary>
    Private Sub btnBlueModoVerboso_ONOFF_Click(sender As Object, e As EventArgs) Handles btnBlueModoVerboso_ONOFF.Click
        Try
            If btnBlueModoVerboso_ONOFF.Text = "Modo Verboso ON" Then
                If Test_Bluetooth_ModoVerboso(True) = True Then
                    chkProcesarRespuestas.Checked = True
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: MODO VERBOSO ON" & vbCrLf, COLOR_VERDE)
                    btnBlueModoVerboso_ONOFF.Text = "Modo Verboso OFF"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: MODO VERBOSO ON ERROR", COLOR_ROJO)
                End If
            Else
                If Test_Bluetooth_ModoVerboso(False) = True Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: MODO VERBOSO OFF" & vbCrLf, COLOR_VERDE)
                    btnBlueModoVerboso_ONOFF.Text = "Modo Verboso ON"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: MODO VERBOSO OFF ERROR", COLOR_ROJO)
                End If
            End If

        Catch ex As Exception
            MsgBox("Error en modo verboso bluetooth:" & ex.Message, MsgBoxStyle.Critical)
            ' The caption is reset after the message box closes, so the next click tries to turn
            ' verbose mode on again.
            btnBlueModoVerboso_ONOFF.Text = "Modo Verboso ON"
        End Try
    End Sub

    ''' <summary>
    ''' A one-shot sleep command. A successful send also ticks chkProcesarRespuestas.
    ''' </summary>
    Private Sub btnBlueModoSleep_Click(sender As Object, e As EventArgs) Handles btnBlueModoSleep.Click
        Try

            If Test_Bluetooth_Sleep() = True Then
                chkProcesarRespuestas.Checked = True
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: SLEEP ON" & vbCrLf, COLOR_VERDE)
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "BLUETOOTH: SLEEP ON ERROR", COLOR_ROJO)
            End If


        Catch ex As Exception
            MsgBox("Error en :" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Tests the display in two steps: the command must succeed first, and only then is the
    ''' operator asked to confirm by eye.
    ''' </summary>
    Private Sub btnTestDisplay_Click(sender As Object, e As EventArgs) Handles btnTestDisplay.Click

        Try
            If Test_Pantalla() = True Then
                chkProcesarRespuestas.Checked = True

                AppendTextoenColor(rtbTestEnCurso, vbCrLf & " ** TEST ON DISPLAY: OK" & vbCrLf, COLOR_VERDE)

                ' The Yes/No box is modal, so the handler waits here. The operator's answer alone
                ' decides the display icon, and a failed command leaves the icon unchanged.
                If MsgBox("Observe el dislplay de la baliza." & vbCrLf & "¿Realiza transiciones de forma correcta?", MsgBoxStyle.YesNo, "Confirmar") = MsgBoxResult.Yes Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & " ** TEST DISPLAY: OK" & vbCrLf, COLOR_VERDE)
                    pboxDisplay.BackgroundImage = My.Resources.check_verde
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & " ** TEST DISPLAY: ERROR" & vbCrLf, COLOR_ROJO)
                    pboxDisplay.BackgroundImage = My.Resources.check_rojo
                End If
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & " ** TEST ON DISPLAY: ERROR", COLOR_ROJO)
            End If


        Catch ex As Exception
            MsgBox("Error en :" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the battery voltage adjustment taken from nudAjusteBateria. The icon reflects only
    ''' this call's result.
    ''' </summary>
    Private Sub btnTestAjustarBateria_Click(sender As Object, e As EventArgs) Handles btnTestAjustarBateria.Click
        Try

            ' NumericUpDown.Value is a Decimal, and Convert.ToSingle narrows it to the Single the
            ' test function takes.
            If Test_Bateria_Ajuste(Convert.ToSingle(nudAjusteBateria.Value)) Then
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** BATERÍA: TENSIÓN AJUSTADA A " & nudAjusteBateria.Value & "v. OK" & vbCrLf, COLOR_VERDE)
                pboxAjusteBateria.BackgroundImage = My.Resources.check_verde
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** BATERÍA: AJUSTE DE TENSIÓN ERROR", COLOR_ROJO)
                pboxAjusteBateria.BackgroundImage = My.Resources.check_rojo
            End If
        Catch ex As Exception
            MsgBox("Error en :" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles verbose battery readings. The caption is the state, and gauBateria is reset on start
    ''' so the stop step can judge the test.
    ''' </summary>
    Private Sub btnBateriaModoVerbosoON_OFF_Click(sender As Object, e As EventArgs) Handles btnBateriaModoVerbosoON_OFF.Click
        Try

            If btnBateriaModoVerbosoON_OFF.Text = "Test BATERÍA ON" Then
                pboxTestBateria.BackgroundImage = My.Resources.check_rojo
                gauBateria.Value = 0

                If Test_Bateria_ModoVerboso(True) Then
                    chkProcesarRespuestas.Checked = True
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST BATERÍA ON: OK" & vbCrLf, COLOR_VERDE)
                    btnBateriaModoVerbosoON_OFF.Text = "Test BATERÍA OFF"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST BATERÍA ON: ERROR", COLOR_ROJO)
                End If
            Else
                If Test_Bateria_ModoVerboso(False) Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & " ** TEST BATERÍA OFF: OK" & vbCrLf, COLOR_VERDE)
                    btnBateriaModoVerbosoON_OFF.Text = "Test BATERÍA ON"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & " ** TEST BATERÍA OFF: ERROR", COLOR_ROJO)
                End If
                ' Checked after the stop command whatever its result. A gauge still at zero leaves
                ' the red icon set at start.
                If gauBateria.Value > 0 Then
                    pboxTestBateria.BackgroundImage = My.Resources.check_verde
                End If
            End If

        Catch ex As Exception
            ' Resets the caption so the toggle restarts from the start branch after an error.
            btnBateriaModoVerbosoON_OFF.Text = "Test BATERÍA ON"
            MsgBox("Error en test batería:" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A one-shot memory check. The icon is green or red according to the result.
    ''' </summary>
    Private Sub btnTestMemoria_Click(sender As Object, e As EventArgs) Handles btnTestMemoria.Click
        Try
            If Test_Memoria_Verificar() Then
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & " ** TEST MEMORIA: OK " & vbCrLf, COLOR_VERDE)
                pboxTestMemoria.BackgroundImage = My.Resources.check_verde

            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & " ** MEMORIA: ERROR", COLOR_ROJO)
                pboxTestMemoria.BackgroundImage = My.Resources.check_rojo
            End If

        Catch ex As Exception
            MsgBox("Error en :" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the LED current set-point from nudAjusteCorrienteLeds. Both log lines include the
    ''' requested value, so failures show what was asked for.
    ''' </summary>
    Private Sub btnTestAjusteCorrienteLeds_Click(sender As Object, e As EventArgs) Handles btnTestAjusteCorrienteLeds.Click
        Try

            ' Writes only an empty line to the console and has no effect on the test.
            Console.WriteLine()

            If Test_CorrienteLed_Ajuste(Convert.ToSingle(nudAjusteCorrienteLeds.Value)) Then
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** CORRIENTE LEDS AJUSTADA A " & nudAjusteCorrienteLeds.Value & "A.: OK" & vbCrLf, COLOR_VERDE)
                pboxAjusteLeds.BackgroundImage = My.Resources.check_verde
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** CORRIENTE LEDS AJUSTADA A " & nudAjusteCorrienteLeds.Value & "A.: ERROR ", COLOR_ROJO)
                pboxAjusteLeds.BackgroundImage = My.Resources.check_rojo
            End If

        Catch ex As Exception
            MsgBox("Error en ajuste de corriente leds :" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles verbose LED current readings. gauCorrienteLeds is reset on start so the stop step
    ''' can judge the test.
    ''' </summary>
    Private Sub btnTestCorriente_Leds_Click(sender As Object, e As EventArgs) Handles btnTestCorriente_Leds.Click
        Try

            If btnTestCorriente_Leds.Text = "Test LEDS ON" Then
                gauCorrienteLeds.Value = 0
                pboxTestLeds.BackgroundImage = My.Resources.check_rojo
                If Test_Corriente_LEDS_ModoVerboso(True) = True Then
                    chkProcesarRespuestas.Checked = True
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST CORRIENTE LEDS ON: OK" & vbCrLf, COLOR_VERDE)
                    btnTestCorriente_Leds.Text = "Test LEDS OFF"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST CORRIENTE LEDS ON: ERROR", COLOR_ROJO)
                End If
            Else

                If Test_Corriente_LEDS_ModoVerboso(False) Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST CORRIENTE LEDS OFF: OK" & vbCrLf, COLOR_VERDE)
                    btnTestCorriente_Leds.Text = "Test LEDS ON"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST CORRIENTE LEDS OFF: ERROR", COLOR_ROJO)
                End If
                ' Evaluated after the stop command regardless of its outcome. Only a gauge that
                ' has moved above zero turns the icon green.
                If gauCorrienteLeds.Value > 0 Then
                    pboxTestLeds.BackgroundImage = My.Resources.check_verde
                End If
            End If
        Catch ex As Exception
            btnTestCorriente_Leds.Text = "Test LEDS ON"
            MsgBox("Error en test de corriente leds :" & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub




    ''' <summary>
    ''' Sends the panel current set-point from nudAjusteCorrientePanel, following the same pattern
    ''' as the LED adjustment above.
    ''' </summary>
    Private Sub btnTestAjusteCorrientePanel_Click(sender As Object, e As EventArgs) Handles btnTestAjusteCorrientePanel.Click
        Try
            Console.WriteLine()


            If Test_Corriente_Panel_Ajuste(Convert.ToSingle(nudAjusteCorrientePanel.Value)) Then
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** CORRIENTE PANEL AJUSTADA A " & nudAjusteCorrientePanel.Value & "A.: OK" & vbCrLf, COLOR_VERDE)
                pboxAjustePanel.BackgroundImage = My.Resources.check_verde
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** CORRIENTE PANEL AJUSTADA A " & nudAjusteCorrientePanel.Value & "A.: ERROR" & vbCrLf, COLOR_ROJO)
                pboxAjustePanel.BackgroundImage = My.Resources.check_rojo
            End If

        Catch ex As Exception
            MsgBox("Error en ajuste de corriente panel:" & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Toggles verbose panel current readings. The caption is the state, and gauCorrientePanel is
    ''' zeroed on start.
    ''' </summary>
    Private Sub btnTestCorrientePanel_ON_OFF_Click(sender As Object, e As EventArgs) Handles btnTestCorrientePanel_ON_OFF.Click
        Try

            If btnTestCorrientePanel_ON_OFF.Text = "Test PANEL ON" Then
                gauCorrientePanel.Value = 0
                pboxTestPanel.BackgroundImage = My.Resources.check_rojo
                If Test_Corriente_PANEL_ModoVerboso(True) = True Then
                    chkProcesarRespuestas.Checked = True
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST CORRIENTE PANEL ON: OK" & vbCrLf, COLOR_VERDE)
                    btnTestCorrientePanel_ON_OFF.Text = "Test PANEL OFF"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST CORRIENTE PANEL ON: ERROR", COLOR_ROJO)
                End If
            Else

                If Test_Corriente_PANEL_ModoVerboso(False) = True Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST CORRIENTE PANEL OFF: OK" & vbCrLf, COLOR_VERDE)
                    btnTestCorrientePanel_ON_OFF.Text = "Test PANEL ON"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST CORRIENTE PANEL OFF: ERROR", COLOR_ROJO)
                End If
                ' Checked after the stop command, as in the LED toggle. A gauge still at zero
                ' leaves the red icon set at start.
                If gauCorrientePanel.Value > 0 Then
                    pboxTestPanel.BackgroundImage = My.Resources.check_verde
                End If

            End If
        Catch ex As Exception
            btnTestCorrientePanel_ON_OFF.Text = "Test PANEL ON"
            MsgBox("Error en ajuste de corriente panel:" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the DIP switch test. All five DIP icons go red on start, and this handler sets none
    ''' of them green, including on stop.
    ''' </summary>
    Private Sub btnTestDips_Click(sender As Object, e As EventArgs) Handles btnTestDips.Click
        Try
            If btnTestDips.Text = "Test DIPS ON" Then
                pboxDips.BackgroundImage = My.Resources.check_rojo
                pboxDip1.BackgroundImage = My.Resources.check_rojo
                pboxDip2.BackgroundImage = My.Resources.check_rojo
                pboxDip3.BackgroundImage = My.Resources.check_rojo
                pboxDip4.BackgroundImage = My.Resources.check_rojo
                ' A failed start leaves the caption at the ON text, so the next click sends the
                ' start again.
                If Test_DIPS_ModoVerboso(True) = True Then
                    chkProcesarRespuestas.Checked = True
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST DIPS ON: OK" & vbCrLf, COLOR_VERDE)
                    btnTestDips.Text = "Test DIPS OFF"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST DIPS ON: ERROR", COLOR_ROJO)
                End If
            Else
                If Test_DIPS_ModoVerboso(False) = True Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST DIPS OFF: OK" & vbCrLf, COLOR_VERDE)
                    btnTestDips.Text = "Test DIPS ON"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "  ** TEST DIPS OFF: ERROR", COLOR_ROJO)
                End If
            End If

        Catch ex As Exception
            ' Restores the ON caption so the next click starts the test again after an error.
            btnTestDips.Text = "Test DIPS ON"
            MsgBox("Error en test dips:" & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub




#End Region

End Class
