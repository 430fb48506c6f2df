Imports System.IO.Ports
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports Microsoft.Win32

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents chkRotarOled As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' Evento click del botón de encendido y apagado del IR
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnTestIRON_OFF_Click(sender As Object, e As EventArgs) Handles btnTestIRON_OFF.Click
        Try


            If btnTestIRON_OFF.Text = "Test IR ON" Then
                'Enciendo el IR
                If Test_IR_ModoVerboso(True) Then
                    chkProcesarRespuestas.Checked = True 'Para test automático
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "IR: TEST ON" & vbCrLf, COLOR_VERDE)
                    btnTestIRON_OFF.Text = "Test IR OFF"
                    'Desactivo los pbox de las teclas
                    pboxTecla_0.Visible = False
                    pboxTecla_1.Visible = False
                    pboxTecla_2.Visible = False
                    pboxTecla_3.Visible = False
                    pboxTecla_4.Visible = False
                    pboxTecla_5.Visible = False
                    pboxTecla_6.Visible = False
                    pboxTecla_7.Visible = False
                    pboxTecla_8.Visible = False
                    pboxTecla_9.Visible = False
                    pboxTecla_A.Visible = False
                    pboxTecla_B.Visible = False
                    pboxTecla_POWER.Visible = False
                    pboxTecla_INFO.Visible = False
                    pboxTecla_OK.Visible = False
                    pboxTecla_UP.Visible = False
                    pboxTecla_DOWN.Visible = False
                    pboxTecla_DER.Visible = False
                    pboxTecla_IZQ.Visible = False
                    mvarTeclasIRpulsadas = 0
                    pboxIR.BackgroundImage = My.Resources.check_rojo
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "IR: TEST ON ERROR", COLOR_ROJO)
                End If
            Else
                If Test_IR_ModoVerboso(False) Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "IR: TEST OFF" & vbCrLf, COLOR_VERDE)
                    btnTestIRON_OFF.Text = "Test IR ON"
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "IR: TEST OFF ERROR", COLOR_ROJO)
                End If
            End If
        Catch ex As Exception
            btnTestIRON_OFF.Text = "Test IR ON"
            MsgBox("Error en test IR:" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Evento click del botón de test del reloj
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnTestRTClecturaFecha_Click(sender As Object, e As EventArgs) Handles btnTestRTClecturaFecha.Click

        Try
            chkProcesarRespuestas.Checked = True
            If Test_RTC_GetDatetime() Then
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "RTC Getdatetime: OK " & vbCrLf, COLOR_VERDE)
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "RTC Getdatetime: ERROR", COLOR_ROJO)
            End If
        Catch ex As Exception
            MsgBox("Error en :" & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

#Region "Gestión de la Serialización y configuración básica"

    ''' <summary>
    ''' Evento click del botón para grabar el num_serie del dispositivo
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnSerializarBaliza_Click(sender As Object, e As EventArgs) Handles btnGrabarBaliza.Click
        Try
            If MsgBox("Se va a grabar este dispositivo. ¿Desea continuar?", MsgBoxStyle.YesNo, "Confirmar") = MsgBoxResult.No Then Exit Sub
            If MsgBox("¿Quieres cancelar el proceso? Los datos serán sobreescritos", MsgBoxStyle.YesNo, "Confirmar") = MsgBoxResult.Yes Then
                Exit Sub
            End If
            Dim mvarContadorErroresLecturaNS As Byte = 0


            Dim trama_respuesta As Byte()
            Dim trama_a_enviar(17) As Byte

            'Cabecera
            trama_a_enviar(0) = &H40 '@ORDEN

            'svm o B360 siguiente bytes
            If chkDispositivoSVM.CheckState = CheckState.Checked Then
                'es un SVM 
                trama_a_enviar(1) = Asc("S") 'ASCII  @SVM
                trama_a_enviar(2) = Asc("V") 'ASCII
                trama_a_enviar(3) = Asc("M") 'ASCII
            Else
                'es un B360
                trama_a_enviar(1) = Asc("3") 'ASCII  @360
                trama_a_enviar(2) = Asc("6") 'ASCII
                trama_a_enviar(3) = Asc("0") 'ASCII

            End If

            If chkDispositivoSVM.CheckState = CheckState.Unchecked Then
                ReDim Preserve trama_a_enviar(14)
                'serialización
                trama_a_enviar(4) = &HF 'tamaño de la trama
                'dato orden
                trama_a_enviar(5) = &H1 ' el tipo de datos a cargar
                trama_a_enviar(6) = &H0 ' el codigo de la memoria a la que va cargar
                'dato
                'tratar num ns
                Dim bytes_a_enviar_NS As Byte() = Uint32ToBytes(&HFFEB) 'la memoria no puede ser 0 asi que le damos un valor q será invariable
                trama_a_enviar(7) = bytes_a_enviar_NS(2)
                trama_a_enviar(8) = bytes_a_enviar_NS(1)
                trama_a_enviar(9) = bytes_a_enviar_NS(0)
                'Siguiente dato es la version del HW
                trama_a_enviar(10) = &H2
                trama_a_enviar(11) = CByte(nudVersionHardware.Value)
                trama_a_enviar(12) = CByte(nudSubversionHW.Value)
                'CRC
            End If
            'el CheckState=2 no escribe serialización 
            CalcularCRC16(trama_a_enviar, trama_a_enviar.Length - 3, True)

            trama_respuesta = EnviarTrama_EsperarRespuesta(trama_a_enviar, 3000)


            'para confirmar que se ha realizado bien hay que hacer una lectura. Aquí solo miramos que devuelve un OK.
            If Not Procesar_Trama_Respuesta(trama_respuesta) Then
                mvarContadorErroresLecturaNS += 1
            End If
            If mvarContadorErroresLecturaNS <> 0 Then
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "¡¡¡ ERROR AL GRABAR EL DISPOSITIVO !!!", COLOR_ROJO)
                MsgBox("Error al grabar el dispositivo", MsgBoxStyle.Exclamation, "Error")
                Exit Sub
            End If

            AppendTextoenColor(rtbTestEnCurso, vbCrLf & "Hw: " & nudVersionHardware.Value & "." & nudSubversionHW.Value, Color.Fuchsia)
            My.Settings.VersionHw = nudVersionHardware.Value
            My.Settings.SubversionHw = nudSubversionHW.Value
            My.Settings.Save()
            MsgBox("Cambios realizados correctamente", MsgBoxStyle.Information, "")
        Catch ex As Exception
            MsgBox("Error en :" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Evento click del botón para leer el num_serie del dispositivo
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnLeerNS_Click(sender As Object, e As EventArgs) Handles btnLeerBaliza.Click
        Try
            If chkDispositivoSVM.Checked Then
                MsgBox("Opción no disponible para dispositivos svm", MsgBoxStyle.Information, "Error")
                Exit Sub
            End If

            Dim trama_a_enviar(12) As Byte

            trama_a_enviar(0) = &H40 '@ORDEN
            trama_a_enviar(1) = Asc("3") 'ASCII  @360
            trama_a_enviar(2) = Asc("6") 'ASCII
            trama_a_enviar(3) = Asc("0") 'ASCII

            'dato orden
            trama_a_enviar(4) = &HD 'tamaño de la trama
            trama_a_enviar(5) = &H0
            trama_a_enviar(6) = &H0
            'dato memoria
            Dim bytes_a_enviar As Byte() = Uint32ToBytes(&HFFE6)
            trama_a_enviar(7) = bytes_a_enviar(2)
            trama_a_enviar(8) = bytes_a_enviar(1)
            trama_a_enviar(9) = bytes_a_enviar(0)
            'dato bytes leidos
            trama_a_enviar(10) = &H7
            'CRC
            CalcularCRC16(trama_a_enviar, trama_a_enviar.Length - 3, True)

            Dim trama_respuesta As Byte()
            trama_respuesta = EnviarTrama_EsperarRespuesta(trama_a_enviar, 3000)

            If Not Procesar_Trama_Respuesta(trama_respuesta) Then
                nudNumSerie.Value = 0
                nudVersionHardware.Value = 0
                nudSubversionHW.Value = 0
                nudSemanaFabricacion.Value = 0
                nudAnoFabricacion.Value = 0
            Else
                nudNumSerie.Value = 65536 * trama_respuesta(11) + 256 * trama_respuesta(12) + trama_respuesta(13)
                nudSemanaFabricacion.Value = trama_respuesta(14)
                nudAnoFabricacion.Value = trama_respuesta(15)
                nudVersionHardware.Value = trama_respuesta(16)
                nudSubversionHW.Value = trama_respuesta(17)
            End If

        Catch ex As Exception
            MsgBox("Error en :" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Recibe un numero de 32 bits y lo parte en 4 bytes
    ''' </summary>
    ''' <param name="ValorIn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Uint32ToBytes(ByVal ValorIn As Int32) As Byte()
        Try
            Return BitConverter.GetBytes(ValorIn)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Evento click del botón para pasar la configuración básica del dispositivo
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEscribirConfigBasica_Click(sender As Object, e As EventArgs) Handles btnEscribirConfigBasica.Click
        Try

            'Mensaje de confirmación
            If MsgBox("Se va a sobreescribir la memoria del dispositivo y no se podrá recuperar. ¿Desea continuar?", MsgBoxStyle.YesNo,
                      "Confirmar") = MsgBoxResult.No Then Exit Sub

            If MsgBox("¿Quieres cancelar el proceso?", MsgBoxStyle.YesNo, "Confirmar") = MsgBoxResult.Yes Then
                Exit Sub
            End If

            'Muestro el cursor de carga
            Me.Cursor = Cursors.WaitCursor

            'Creo la lista para la configuración
            Dim l_config_basica As New List(Of Byte())


            'Creo los otros objetos auxiliares que me van a hacer falta
            Dim array_string_aux As String()

            'Recorro todas las líneas que hay en el textbox, cargando las tramas por separado
            For Each linea In Split(txtTramasConfiguracion.Text, vbCrLf)
                If linea.Length = 0 Then Continue For
                If linea(0) = "#" Or linea(0) = " " Then Continue For

                array_string_aux = Split(linea, ", ")

                'Creo el array de bytes y lo dimensiono adecuadamente
                Dim array_bytes_aux(array_string_aux.Length - 1) As Byte
                'Por cada uno cargo un byte del array
                For i = 0 To array_string_aux.Length - 1
                    array_bytes_aux(i) = CByte(array_string_aux(i))
                Next

                l_config_basica.Add(array_bytes_aux)
            Next


            mvarProcesoConexionCanceladoPorUsuario = False
            'Ahora que tengo la lista con todos las tramas, las envío una a una
            'Esperando si se confirma
            Dim mvar_RespuestaEnviar As Byte()
            Dim mvar_contador_errores As Integer = 0
            Dim max_reenvios As Short = 4
            Dim mvar_listaErrores As String = ""
            For numTrama = 0 To l_config_basica.Count - 1
                Application.DoEvents() 'Para dar tiempo a la gestión del botón cancelar
                For contadorEnvios = 0 To max_reenvios
                    Mi_Sleep(150)
                    mvar_RespuestaEnviar = EnviarTrama_EsperarRespuesta(l_config_basica.Item(numTrama), 2000)
                    'Si me devuelven algo, es que se ha realizado la consulta
                    If Not IsNothing(mvar_RespuestaEnviar) Then
                        'Debería de tener una longitud de 13
                        If mvar_RespuestaEnviar.Length = 13 Then
                            If Procesar_Trama_Respuesta(mvar_RespuestaEnviar) Then
                                btnEscribirConfigBasica.Text = "ESCRIBIR CONFIGURACIÓN (" & numTrama & ")  " & contadorEnvios + 1 & "/5   OK."
                                Exit For
                            End If
                        End If
                    End If

                    If contadorEnvios = max_reenvios Then
                        mvar_listaErrores = mvar_listaErrores & numTrama & ", "
                        mvar_contador_errores += 1
                    End If
                    'Mensaje de reintento
                    btnEscribirConfigBasica.Text = "ESCRIBIR CONFIGURACIÓN (" & numTrama & ")  " & contadorEnvios + 1 & "/5   __."
                    Mi_Sleep(250)
                    If mvarProcesoConexionCanceladoPorUsuario Then
                        Exit For
                    End If


                Next
                If mvarProcesoConexionCanceladoPorUsuario Then
                    Exit For
                End If

            Next

            'Tras un STOP no se envía nada más: el envío pondría a False el aviso de cancelación
            If Not mvarProcesoConexionCanceladoPorUsuario Then
            If chkRotarOled.Checked Then
                Test_RotarPantalla(1)
            Else
                Test_RotarPantalla(0)
            End If
            End If

            'Elimino el cursor de carga
            Me.Cursor = Cursors.Default

            If mvar_listaErrores <> "" Then
                MsgBox("Error en las tramas: " & mvar_listaErrores)
            End If

            If mvarProcesoConexionCanceladoPorUsuario Then
                MsgBox("Proceso de conexión cancelado por el usuario.", MsgBoxStyle.Information)
            Else
                If mvar_contador_errores > 0 Then
                    MsgBox("Se han producido " & mvar_contador_errores & " errores en la escritura", MsgBoxStyle.Critical, "Error")
                Else
                    MsgBox(l_config_basica.Count & " tramas escritas de forma correcta", MsgBoxStyle.Information)

                End If

            End If

            btnEscribirConfigBasica.Text = "ESCRIBIR CONFIGURACIÓN"

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            btnEscribirConfigBasica.Text = "ESCRIBIR CONFIGURACIÓN"
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Programa que procesa las tramas de respuesta de configuración y las imprime por pantalla
    ''' </summary>
    ''' <param name="TramaIn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Procesar_Trama_Respuesta(ByVal TramaIn As Byte()) As Boolean
        Try
            If IsNothing(TramaIn) Then Return False
            If TramaIn.Length < 11 Then Return False
            Dim mvar_tipo_orden = TramaIn(5)
            Dim error_orden = TramaIn(POS_RESULTADO)
            If error_orden = RESPUESTA_OK Then
                Select Case mvar_tipo_orden
                    Case &H0
                        'num de serie
                    Case &H1
                        'telefonos
                    Case &H2
                End Select

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Boton para cancelar la ejecución actual 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        mvarProcesoConexionCanceladoPorUsuario = True
    End Sub

#End Region

#Region "Menú de Test"

    ''' <summary>
    ''' Evento click del botón de encendido del GSM
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnTestGSM_ON_Click(sender As Object, e As EventArgs) Handles btnTestGSM_ON.Click, btnTest4G_ON.Click, btnTest4G_LP_ON.Click
        Try
            If MsgBox("Se va a realizar el test a una SIM con PIN = " & nudPin.Value, MsgBoxStyle.YesNo, "¿Continuar?") = MsgBoxResult.No Then Exit Sub
            chkGSM_lamadaRecibida.CheckState = CheckState.Unchecked
            chkGSM_SMSEnviado.CheckState = CheckState.Unchecked
            chkGSM_Tension4v.CheckState = CheckState.Unchecked

            If sender.name = "btnTestGSM_ON" Then
                'Enciendo el GSM
                If Test_gsm_4G_ModoVerboso(True, False, CShort(nudPin.Value)) Then
                    chkProcesarRespuestas.Checked = True 'Para test automático
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "GSM: TEST ON" & vbCrLf, COLOR_VERDE)
                    If MsgBox("Mida la tensión de referencia de 4v." & vbCrLf & "¿Es correcta?",
                       MsgBoxStyle.YesNo, "Verificar 4v") = MsgBoxResult.Yes Then
                        AppendTextoenColor(rtbTestEnCurso, vbCrLf & "GSM: TENSIÓN 4V OK", COLOR_VERDE)
                        chkGSM_Tension4v.CheckState = CheckState.Checked
                    Else
                        chkGSM_Tension4v.CheckState = CheckState.Unchecked
                        Dim valor_4v = InputBox("¿Tensión en el punto 4v.?", "Verificar")
                        AppendTextoenColor(rtbTestEnCurso, vbCrLf & "GSM: TENSIÓN 4V ERROR " & "(" & valor_4v & ".v" & ")", COLOR_ROJO)
                    End If
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "GSM: TEST ON ERROR", COLOR_ROJO)
                End If
            ElseIf sender.name = "btnTest4G_ON" Then
                If Test_gsm_4G_ModoVerboso(True, True, CShort(nudPin.Value)) Then
                    chkProcesarRespuestas.Checked = True 'Para test automático
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G: TEST ON" & vbCrLf, COLOR_VERDE)
                    If MsgBox("Mida la tensión de referencia de 4v." & vbCrLf & "¿Es correcta?",
                       MsgBoxStyle.YesNo, "Verificar 4v") = MsgBoxResult.Yes Then
                        AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G: TENSIÓN 4V OK", COLOR_VERDE)
                        chkGSM_Tension4v.CheckState = CheckState.Checked
                    Else
                        chkGSM_Tension4v.CheckState = CheckState.Unchecked
                        Dim valor_4v = InputBox("¿Tensión en el punto 4v.?", "Verificar")
                        AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G: TENSIÓN 4V ERROR " & "(" & valor_4v & ".v" & ")", COLOR_ROJO)
                    End If
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G: TEST ON ERROR", COLOR_ROJO)
                End If
            Else
                'Enciendo 4G_LP
                If Test_4G_LP_ModoVerboso(True, CShort(nudPin.Value)) Then
                    chkProcesarRespuestas.Checked = True 'Para test automático
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G -LP-: TEST ON" & vbCrLf, COLOR_VERDE)
                    If MsgBox("Mida la tensión de referencia de 4v." & vbCrLf & "¿Es correcta?",
                              MsgBoxStyle.YesNo, "Verificar 4v") = MsgBoxResult.Yes Then
                        AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G -LP-: TENSIÓN 4V OK", COLOR_VERDE)
                        chkGSM_Tension4v.CheckState = CheckState.Checked
                    Else
                        chkGSM_Tension4v.CheckState = CheckState.Unchecked
                        Dim valor_4v = InputBox("¿Tensión en el punto 4v.?", "Verificar")
                        AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G -LP-: TENSIÓN 4V ERROR " & "(" & valor_4v & ".v" & ")", COLOR_ROJO)
                    End If
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G -LP-: TEST ON ERROR", COLOR_ROJO)
                End If
            End If

        Catch ex As Exception
            MsgBox("Error test: " & ex.Message, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Evento click del botón de apagado del GSM
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnTestGSM_OFF_Click(sender As Object, e As EventArgs) Handles btnTestGSM_OFF.Click, btnTest4G_OFF.Click, btnTest4G_LP_OFF.Click
        Try
            If sender.name = "btnTestGSM_OFF" Then
                'Apago el GSM
                If Test_gsm_4G_ModoVerboso(False, False, CShort(nudPin.Value)) Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "GSM: TEST OFF" & vbCrLf, COLOR_VERDE)
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "GSM: TEST OFF ERROR", COLOR_ROJO)
                End If
            ElseIf sender.name = "btnTest4G_OFF" Then
                If Test_gsm_4G_ModoVerboso(False, True, CShort(nudPin.Value)) Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G: TEST OFF" & vbCrLf, COLOR_VERDE)
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G: TEST OFF ERROR", COLOR_ROJO)
                End If
            Else
                If Test_4G_LP_ModoVerboso(False, CShort(nudPin.Value)) Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G -LP-: TEST OFF" & vbCrLf, COLOR_VERDE)
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G -LP-: TEST OFF ERROR", COLOR_ROJO)
                End If
            End If
        Catch ex As Exception
            MsgBox("Error test: " & ex.Message, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Evento click del botón para activar el Iridium
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnTestIridium_ON_Click(sender As Object, e As EventArgs) Handles btnTestIridium_ON.Click
        Try
            If Test_iridium_ModoVerboso(True) Then
                chkProcesarRespuestas.Checked = True
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "IRIDIUM: TEST ON" & vbCrLf, COLOR_VERDE)
                txtImeiIridium.Text = ""
                tgbEntrada1.ToggleState = ToggleButtonState.Inactive
                tgbEntrada2.ToggleState = ToggleButtonState.Inactive
                tgbEntrada3.ToggleState = ToggleButtonState.Inactive
                chkIridium_Tension5v.Checked = False
                If MsgBox("Mida la tensión de referencia de 5v." & vbCrLf & "¿Es correcta?",
                           MsgBoxStyle.YesNo, "Verificar 5v") = MsgBoxResult.Yes Then
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "IRIDIM: TENSIÓN 5V OK", COLOR_VERDE)
                    chkIridium_Tension5v.CheckState = CheckState.Checked
                Else
                    chkIridium_Tension5v.CheckState = CheckState.Unchecked
                    Dim valor_5v = InputBox("¿Tensión en el punto 5v.?", "Verificar")
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & "IRIDIUM: TENSIÓN 5V ERROR " & "(" & valor_5v & ".v" & ")", COLOR_ROJO)
                End If
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "IRIDIUM: TEST ON ERROR", COLOR_ROJO)
            End If

        Catch ex As Exception
            MsgBox("Error test: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Evento click del botón de apagado del Iridium
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnTestIridium_OFF_Click(sender As Object, e As EventArgs) Handles btnTestIridium_OFF.Click
        Try
            If Test_iridium_ModoVerboso(False) Then
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "IRIDIUM: TEST OFF" & vbCrLf, COLOR_VERDE)
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "IRIDIUM: TEST OFF ERROR", COLOR_ROJO)
            End If
        Catch ex As Exception
            MsgBox("Error test: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Evento click de los botones de rotación del display: 0º o 180º
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnRotarDisplay_Click(sender As Object, e As EventArgs) Handles btnRotarDisplay0.Click, btnRotarDisplay180.Click
        Try
            Dim rotacion As Byte = IIf(sender.name = "btnRotarDisplay180", 1, 0)
            Dim grados As String = IIf(rotacion = 1, "180º", "0º")
            If Test_RotarPantalla(rotacion) Then
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "DISPLAY: ROTACIÓN " & grados & " OK" & vbCrLf, COLOR_VERDE)
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "DISPLAY: ROTACIÓN " & grados & " ERROR", COLOR_ROJO)
            End If
        Catch ex As Exception
            MsgBox("Error en rotación del display: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Evento click del botón de envío de SMS del 4G -LP- al número indicado
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnTest4G_LP_EnviarSMS_Click(sender As Object, e As EventArgs) Handles btnTest4G_LP_EnviarSMS.Click
        Try
            If Test_4G_LP_EnviarSMS(CStr(nudTest4G_LP_TelfSMS.Value)) Then
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G -LP-: SMS ENVIADO A " & nudTest4G_LP_TelfSMS.Value & vbCrLf, COLOR_VERDE)
            Else
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "4G -LP-: SMS ERROR", COLOR_ROJO)
            End If
        Catch ex As Exception
            MsgBox("Error test: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Cambio del tipo de dispositivo: se guarda en los ajustes y un SVM no tiene timemark de GPS
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub chkDispositivoSVM_CheckedChanged(sender As Object, e As EventArgs) Handles chkDispositivoSVM.CheckedChanged
        Try
            My.Settings.DispositivoSVM = chkDispositivoSVM.Checked
            My.Settings.Save()
            chkGPSTimemark.Visible = Not chkDispositivoSVM.Checked
        Catch ex As Exception
            MsgBox("Error al guardar el tipo de dispositivo: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Guarda el registro del test como informe en el fichero que elija el usuario
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lnkGuardarInforme_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkGuardarInforme.LinkClicked
        Try
            If sfdInforme.ShowDialog() = DialogResult.OK Then
                IO.File.WriteAllText(sfdInforme.FileName, rtbTestEnCurso.Text, System.Text.Encoding.UTF8)
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & "INFORME GUARDADO EN " & sfdInforme.FileName, COLOR_VERDE)
            End If
        Catch ex As Exception
            MsgBox("Error al guardar el informe: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Test completo: modo test y, uno tras otro, los tests de cada parte con sus propios botones.
    ''' Los de botón ON/OFF se encienden, esperan unos segundos a sus lecturas y se apagan.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnIniciarTestCompleto_Click(sender As Object, e As EventArgs) Handles btnIniciarTestCompleto.Click
        Try
            AppendTextoenColor(rtbTestEnCurso, vbCrLf & "** TEST COMPLETO **", COLOR_VERDE)
            btnTestOn_Click(btnTestOn, EventArgs.Empty)
            If Not tabControlTEST.Enabled Then Exit Sub

            Test_Completo_ON_OFF(btnGPSTestON_OFF, AddressOf btnGPSTestON_Click)
            sldPWM_MouseUp(Nothing, Nothing)
            Test_Completo_ON_OFF(btnTestTemperatura, AddressOf btnTestTemperatura_Click)
            Test_Completo_ON_OFF(btnTestFotocelulaON, AddressOf btnTestFotocelulaON_Click)
            btnTestBluetooth_Click(btnTestBluetooth, EventArgs.Empty)
            Mi_Sleep(SEGUNDOS_LECTURAS_TEST_COMPLETO * 1000)
            btnTestDisplay_Click(btnTestDisplay, EventArgs.Empty)
            Test_Completo_ON_OFF(btnBateriaModoVerbosoON_OFF, AddressOf btnBateriaModoVerbosoON_OFF_Click)
            btnTestMemoria_Click(btnTestMemoria, EventArgs.Empty)
            Test_Completo_ON_OFF(btnTestCorriente_Leds, AddressOf btnTestCorriente_Leds_Click)
            Test_Completo_ON_OFF(btnTestCorrientePanel_ON_OFF, AddressOf btnTestCorrientePanel_ON_OFF_Click)
            Test_Completo_ON_OFF(btnTestDips, AddressOf btnTestDips_Click)
            Test_Completo_ON_OFF(btnTestIRON_OFF, AddressOf btnTestIRON_OFF_Click)
            btnTestRTClecturaFecha_Click(btnTestRTClecturaFecha, EventArgs.Empty)

            AppendTextoenColor(rtbTestEnCurso, vbCrLf & "** TEST COMPLETO FINALIZADO **" & vbCrLf, COLOR_VERDE)
        Catch ex As Exception
            MsgBox("Error en test completo: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Const SEGUNDOS_LECTURAS_TEST_COMPLETO As Integer = 5

    ''' <summary>
    ''' Enciende un test de botón ON/OFF, espera sus lecturas y lo apaga, para que fije su veredicto
    ''' </summary>
    Private Sub Test_Completo_ON_OFF(boton As Button, manejador As EventHandler)
        If boton.Text.EndsWith("ON") Then manejador(boton, EventArgs.Empty)
        Mi_Sleep(SEGUNDOS_LECTURAS_TEST_COMPLETO * 1000)
        If boton.Text.EndsWith("OFF") Then manejador(boton, EventArgs.Empty)
    End Sub

#End Region
End Class
