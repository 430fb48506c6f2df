' Wraps each device test command in a Boolean function. Each function picks a test group code and
' a subcommand code from the constants below, may pack a small payload, and sends them through
' Enviar_Telemando; Test_RotarPantalla instead builds a whole frame and sends it with
' EnviarTrama_EsperarRespuesta. A call succeeds only when the reply holds more than POS_RESULTADO
' bytes and the byte at that index equals RESPUESTA_OK; a missing reply, a short reply or any
' other status byte gives False. The four functions with no Try block let exceptions reach the
' caller, and the rest show the exception in a message box and return False. No state is kept
' between calls, so the functions can be called in any order the device accepts.
Imports System.Math
Imports Microsoft.VisualBasic.ControlChars

Module modTest

    ''' <summary>
    ''' Index of the status byte in every reply. Each function checks that the reply is longer than
    ''' this index before reading it.
    ''' </summary>
    Public Const POS_RESULTADO As Integer = 10
    ''' <summary>
    ''' Only RESPUESTA_OK counts as success in this module, so a busy reply (2) returns False just
    ''' like an error reply (0).
    ''' </summary>
    Public Const RESPUESTA_ERROR As Integer = 0
    Public Const RESPUESTA_OK As Integer = 1
    Public Const RESPUESTA_OCUPADA As Integer = 2

    Public Const COMANDO_LECTURA As Integer = 0
    Public Const COMANDO_ESCRITURA As Integer = 1
    Public Const COMANDO_TELEMANDO As Integer = 2
    Public Const COMANDO_TEST As Integer = 3

    ''' <summary>
    ''' Each TEST_* constant is a group code, and the constants under it are subcommand codes inside
    ''' that group. Subcommand numbers repeat across groups (1 is power on for GPS and Bluetooth and
    ''' verbose on for several others), so only the pair of group and subcommand identifies an
    ''' action.
    ''' </summary>
    Public Const TEST_GENERAL As Integer = 1
    Public Const GENERAL_TEST_OFF As Integer = 0
    Public Const GENERAL_TEST_ON As Integer = 1
    Public Const GENERAL_APAGAR_SALIDAS As Integer = 2
    Public Const GENERAL_ECHO As Integer = 3
    Public Const GENERAL_ANALOGICAS_OFF As Integer = 4
    Public Const GENERAL_ANALOGICAS_ON As Integer = 5

    Public Const TEST_GPS As Integer = 2
    Public Const GPS_ALIMENTACION_OFF As Integer = 0
    Public Const GPS_ALIMENTACION_ON As Integer = 1
    Public Const GPS_TEST_COMUNICACION As Integer = 2
    Public Const GPS_TEST_OFF As Integer = 3
    Public Const GPS_TEST_ON As Integer = 4
    Public Const GPS_SINCRONIZAR_RTC As Integer = 5

    Public Const TEST_BLUETOOTH As Integer = 3
    Public Const BLUE_ALIMENTACION_OFF As Integer = 0
    Public Const BLUE_ALIMENTACION_ON As Integer = 1
    Public Const BLUE_TEST As Integer = 2
    Public Const BLUE_MODO_VERBOSO_OFF As Integer = 3
    Public Const BLUE_MODO_VERBOSO_ON As Integer = 4
    Public Const BLUE_MODO_SLEEP As Integer = 5

    Public Const TEST_DISPLAY As Integer = 4
    Public Const DISPLAY_ALIMENTACION_OFF As Integer = 0
    Public Const DISPLAY_ALIMENTACION_ON As Integer = 1
    Public Const DISPLAY_PANTALLA_ON As Integer = 2
    Public Const DISPLAY_TEST_OLED As Integer = 3
    Public Const DISPLAY_PRINT_TEXTO As Integer = 4

    Public Const TEST_MINIDIP As Integer = 5
    Public Const MINIDIP_MODO_VERBOSO_OFF As Integer = 0
    Public Const MINIDIP_MODO_VERBOSO_ON As Integer = 1

    Public Const TEST_RTC As Integer = 6
    Public Const RTC_GETDATETIME As Integer = 0
    Public Const RTC_SETDATETIME As Integer = 1

    Public Const TEST_PUERTOTEL As Integer = 7

    Public Const TEST_FOTOCELULA As Integer = 8
    Public Const FOTOCELULA_TEMPERATURA_OFF As Integer = 0
    Public Const FOTOCELULA_TEMPERATURA_ON As Integer = 1
    ''' <summary>
    ''' Within this group the temperature pair uses 0 and 1, and verbose mode uses 3 for ON and 2
    ''' for OFF. That is the reverse of the order these two lines are written in, so pass the names
    ''' rather than raw numbers.
    ''' </summary>
    Public Const FOTOCELULA_MODO_VERBOSO_ON As Integer = 3
    Public Const FOTOCELULA_MODO_VERBOSO_OFF As Integer = 2

    Public Const TEST_IRDA As Integer = 9
    Public Const IRDA_MODO_VERBOSO_OFF As Integer = 0
    Public Const IRDA_MODO_VERBOSO_ON As Integer = 1

    Public Const TEST_MEMORIA As Integer = 10
    Public Const MEMORIA_TEST As Integer = 0

    Public Const TEST_BATERIA As Integer = 11
    Public Const BATERIA_MODO_VERBOSO_OFF As Integer = 0
    Public Const BATERIA_MODO_VERBOSO_ON As Integer = 1
    Public Const BATERIA_AJUSTE_TENSION As Integer = 2

    Public Const TEST_LEDS As Integer = 12
    ''' <summary>
    ''' LED subcommands start at 2. Test_Led_PWMx sends this code with the caller's single byte as
    ''' payload.
    ''' </summary>
    Public Const LEDS_PWMx As Integer = 2
    Public Const LEDS_MODO_VERBOSO_OFF As Integer = 3
    Public Const LEDS_MODO_VERBOSO_ON As Integer = 4
    Public Const LEDS_AJUSTE_CORRIENTE As Integer = 5

    Public Const TEST_MPPT As Integer = 13
    Public Const MPPT_MODO_VERBOSO_OFF As Integer = 0
    Public Const MPPT_MODO_VERBOSO_ON As Integer = 1
    Public Const MPPT_AJUSTE_CORRIENTE As Integer = 2

    Public Const TEST_GSM As Integer = 14
    Public Const GSM_VERBOSO_OFF As Integer = 0
    Public Const GSM_VERBOSO_ON As Integer = 1

    Public Const TEST_IRIDIUM As Integer = 15
    Public Const IRIDIUM_VERBOSO_OFF As Integer = 0
    Public Const IRIDIUM_VERBOSO_ON As Integer = 1

    Public Const TEST_4G As Integer = 16
    ''' <summary>
    ''' The leading underscore is required because a Visual Basic identifier cannot begin with a
    ''' digit.
    ''' </summary>
    Public Const _4G_VERBOSO_OFF As Integer = 0
    Public Const _4G_VERBOSO_ON As Integer = 1

    'TEST 4G_LP
    Public Const TEST_4G_LP As Integer = 17
    Public Const _4G_LP_VERBOSO_OFF As Integer = 0
    Public Const _4G_LP_VERBOSO_ON As Integer = 1
    ''' <summary>
    ''' Test_4G_LP_EnviarSMS sends this subcommand with a payload of one length byte followed by one
    ''' byte per character.
    ''' </summary>
    Public Const _4G_LP_ENVIAR_SMS As Integer = 2

    'TEST Radio
    Public Const TEST_RADIO As Integer = 18
    Public Const RADIO_VERBOSO_OFF As Integer = 0
    Public Const RADIO_VERBOSO_ON As Integer = 1
    Public Const RADIO_POTENCIA As Integer = 2

    'AIS
    Public Const TEST_AIS As Integer = 19
    Public Const AIS_VERBOSO_OFF As Integer = 0
    Public Const AIS_VERBOSO_ON As Integer = 1

    'Parametros físicos.
    Public Const ESCRITURA_PARAMETROS As Integer = 0
    Public Const ESCRITURA_PRO As Integer = 1
    Public Const ESCRITURA_RITMOSPERSONALES As Integer = 2
    Public Const ESCRITURA_RITMOS As Integer = 3

    ''' <summary>
    ''' Sends GENERAL_TEST_ON in the general group. It returns True only when the reply carries an
    ''' OK status, and it reports exceptions in a message box instead of throwing.
    ''' </summary>
    Public Function Test_Activar_Test() As Boolean
        Dim resp() As Byte
        Try
            resp = Enviar_Telemando(TEST_GENERAL, GENERAL_TEST_ON)
            If resp Is Nothing Then
                Return False
            End If
            ' The length test comes first so AndAlso skips the index read on short replies. For
            ' example, an 8-byte reply returns False instead of raising IndexOutOfRangeException.
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error al activar el modo TEST ON: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of Test_Activar_Test that sends GENERAL_TEST_OFF (0) in the same group, with the
    ''' same success rule.
    ''' </summary>
    Public Function Test_DESActivar_Test() As Boolean
        Dim resp() As Byte
        Try
            resp = Enviar_Telemando(TEST_GENERAL, GENERAL_TEST_OFF)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error al activar el modo TEST OFF: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends GENERAL_ECHO and gives True only when the device answers with an OK status, so the
    ''' result shows whether a full round trip worked.
    ''' </summary>
    Public Function Test_Echo() As Boolean
        Dim resp() As Byte
        Try
            resp = Enviar_Telemando(TEST_GENERAL, GENERAL_ECHO)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error al activar el modo TEST OFF: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Powers the GPS on with subcommand 1 in group 2. No payload is sent.
    ''' </summary>
    Public Function Test_GPS_Alimentacion_ON() As Boolean
        Dim resp() As Byte

        Try
            resp = Enviar_Telemando(TEST_GPS, GPS_ALIMENTACION_ON)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error telemando Alimentación GPS ON: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Powers the GPS off with subcommand 0 in group 2, using the same reply check as the power-on
    ''' call.
    ''' </summary>
    Public Function Test_GPS_Alimentacion_OFF() As Boolean
        Dim resp() As Byte
        Try
            resp = Enviar_Telemando(TEST_GPS, GPS_ALIMENTACION_OFF)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error telemando alimentación GPS OFF:" & ex.Message, vbCritical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends GPS_TEST_ON (4), which is a separate subcommand from GPS_ALIMENTACION_ON (1), so
    ''' powering the GPS and starting its test are two different requests.
    ''' </summary>
    Public Function Test_GPS_ON() As Boolean
        Dim resp() As Byte
        Try
            resp = Enviar_Telemando(TEST_GPS, GPS_TEST_ON)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error al activar el modo TEST OFF: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps valor in a one-element array as the payload, so the whole 0 to 255 range is forwarded
    ''' unchanged.
    ''' </summary>
    Public Function Test_Led_PWMx(ByVal valor As Byte) As Boolean
        Dim resp() As Byte
        Try
            resp = Enviar_Telemando(TEST_LEDS, LEDS_PWMx, {valor})
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error TEST PWM: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The flag chooses FOTOCELULA_TEMPERATURA_ON (1) or _OFF (0) in group 8, and both branches
    ''' share the reply check.
    ''' </summary>
    Public Function Test_Temperatura(activado As Boolean) As Boolean
        Dim resp() As Byte
        Try
            If activado Then
                resp = Enviar_Telemando(TEST_FOTOCELULA, FOTOCELULA_TEMPERATURA_ON)
            Else
                resp = Enviar_Telemando(TEST_FOTOCELULA, FOTOCELULA_TEMPERATURA_OFF)
            End If

            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test temperatura: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The flag chooses subcommand 3 (verbose on) or 2 (verbose off) in the same group 8 used by
    ''' Test_Temperatura.
    ''' </summary>
    Public Function Test_Fotocelula_Activado(ByVal activado As Boolean) As Boolean
        Dim resp() As Byte
        Try
            If activado Then
                resp = Enviar_Telemando(TEST_FOTOCELULA, FOTOCELULA_MODO_VERBOSO_ON)
            Else
                resp = Enviar_Telemando(TEST_FOTOCELULA, FOTOCELULA_MODO_VERBOSO_OFF)
            End If
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test fotocélula activado: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends BLUE_TEST (2) in group 3 with no payload.
    ''' </summary>
    Public Function Test_Bluetooth_General() As Boolean
        Dim resp() As Byte

        Try
            resp = Enviar_Telemando(TEST_BLUETOOTH, BLUE_TEST)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error TEST BLUE: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends BLUE_MODO_SLEEP (5) in group 3 with no payload.
    ''' </summary>
    Public Function Test_Bluetooth_Sleep() As Boolean
        Dim resp() As Byte

        Try
            resp = Enviar_Telemando(TEST_BLUETOOTH, BLUE_MODO_SLEEP)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error sleep BLUE: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The flag chooses subcommand 1 (power on) or 0 (power off) in group 3.
    ''' </summary>
    Public Function Test_Bluetooth_Power(activado As Boolean) As Boolean
        Dim resp() As Byte
        Try
            If activado Then
                resp = Enviar_Telemando(TEST_BLUETOOTH, BLUE_ALIMENTACION_ON)
            Else
                resp = Enviar_Telemando(TEST_BLUETOOTH, BLUE_ALIMENTACION_OFF)
            End If

            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error power bluetooth: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The flag chooses subcommand 4 (verbose on) or 3 (verbose off) in group 3.
    ''' </summary>
    Public Function Test_Bluetooth_ModoVerboso(activado As Boolean) As Boolean
        Dim resp() As Byte
        Try
            If activado Then
                resp = Enviar_Telemando(TEST_BLUETOOTH, BLUE_MODO_VERBOSO_ON)
            Else
                resp = Enviar_Telemando(TEST_BLUETOOTH, BLUE_MODO_VERBOSO_OFF)
            End If

            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error power bluetooth: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends DISPLAY_TEST_OLED (3) in group 4 with no payload.
    ''' </summary>
    Public Function Test_Pantalla() As Boolean
        Dim resp() As Byte

        Try
            resp = Enviar_Telemando(TEST_DISPLAY, DISPLAY_TEST_OLED)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error TEST BLUE: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds its frame byte by byte instead of going through Enviar_Telemando. Every header, size
    ''' and option byte written here therefore has to match what the device expects for this
    ''' request.
    ''' </summary>
    Public Function Test_RotarPantalla(ByVal Rotacion As Byte) As Boolean
        Dim resp() As Byte

        Try
            ' comando(13) declares indices 0 to 13, a 14-byte frame. Bytes 12 and 13 are never
            ' assigned here, so they are still zero when the CRC routine is called.
            Dim comando(13) As Byte


            ' Bytes 0 to 3 are a fixed header written as literal values. Byte 4 is the frame
            ' length, 14 as in Enviar_Telemando, 5 the version and 6 the action.
            comando(0) = 64 '@
            comando(1) = 51
            comando(2) = 54
            comando(3) = 48 '0
            comando(4) = &HE
            comando(5) = 1  'version
            comando(6) = 1  'acción

            ' Converts the constant 44, and only three of the resulting bytes are used below.
            Dim Num As Byte() = Uint32ToBytes(44)  'Calculamos el tamaño del bloque

            ' Bytes 2, 1 and 0 of the converted value go to frame positions 7, 8 and 9, in that
            ' order.
            comando(7) = Num(2)        'Tamaño total
            comando(8) = Num(1)
            comando(9) = Num(0)

            ' Byte 10 selects option 1, and byte 11 carries the caller's Rotacion value without
            ' any range check.
            comando(10) = 1         'OCHAR: 1)Rotar pantalla
            comando(11) = Rotacion

            ' Passes the frame, a count of comando.Length - 3 (14 - 3 = 11) and True.
            CalcularCRC16(comando, comando.Length - 3, True)
            ' Sends the finished frame with 3000 as the wait argument. A Nothing result, meaning
            ' no reply, gives False below.
            resp = EnviarTrama_EsperarRespuesta(comando, 3000)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error en :" + ex.Message, vbCritical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' FloatToBytes turns the Single into the payload for BATERIA_AJUSTE_TENSION. There is no Try
    ''' here, so an exception from the conversion or the send reaches the caller instead of a
    ''' message box.
    ''' </summary>
    Public Function Test_Bateria_Ajuste(tension As Single) As Boolean
        Dim resp() As Byte
        Dim Valor() As Byte = FloatToBytes(tension)
        resp = Enviar_Telemando(TEST_BATERIA, BATERIA_AJUSTE_TENSION, Valor)
        If resp Is Nothing Then
            Return False
        End If
        If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The flag chooses subcommand 1 (verbose on) or 0 (verbose off) in group 11.
    ''' </summary>
    Public Function Test_Bateria_ModoVerboso(activado As Boolean) As Boolean
        Dim resp() As Byte
        Try
            If activado Then
                resp = Enviar_Telemando(TEST_BATERIA, BATERIA_MODO_VERBOSO_ON)
            Else
                resp = Enviar_Telemando(TEST_BATERIA, BATERIA_MODO_VERBOSO_OFF)
            End If
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error power bluetooth: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends MEMORIA_TEST (0) in group 10. Without a Try block, exceptions propagate to the caller,
    ''' and only the status byte decides the result.
    ''' </summary>
    Public Function Test_Memoria_Verificar() As Boolean
        Dim resp() As Byte

        resp = Enviar_Telemando(TEST_MEMORIA, MEMORIA_TEST)
        If resp Is Nothing Then
            Return False
        End If
        If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same pattern as Test_Bateria_Ajuste, but with LEDS_AJUSTE_CORRIENTE (5) in group 12.
    ''' Exceptions are not caught here either.
    ''' </summary>
    Public Function Test_CorrienteLed_Ajuste(ByVal corriente As Single) As Boolean
        Dim resp() As Byte
        Dim Valor() As Byte = FloatToBytes(corriente)
        resp = Enviar_Telemando(TEST_LEDS, LEDS_AJUSTE_CORRIENTE, Valor)
        If resp Is Nothing Then
            Return False
        End If
        If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The flag chooses subcommand 4 (verbose on) or 3 (verbose off) in the LED group 12.
    ''' </summary>
    Public Function Test_Corriente_LEDS_ModoVerboso(ByVal activado As Boolean) As Boolean
        Dim resp() As Byte
        Try
            If activado Then
                resp = Enviar_Telemando(TEST_LEDS, LEDS_MODO_VERBOSO_ON)
            Else
                resp = Enviar_Telemando(TEST_LEDS, LEDS_MODO_VERBOSO_OFF)
            End If
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test corriente verboso: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the converted Single with MPPT_AJUSTE_CORRIENTE (2) in group 13. As with the other
    ''' adjustment calls, exceptions reach the caller.
    ''' </summary>
    Public Function Test_Corriente_Panel_Ajuste(ByVal corriente As Single) As Boolean
        Dim resp() As Byte
        Dim Valor() As Byte = FloatToBytes(corriente)
        resp = Enviar_Telemando(TEST_MPPT, MPPT_AJUSTE_CORRIENTE, Valor)
        If resp Is Nothing Then
            Return False
        End If
        If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The flag chooses subcommand 1 (verbose on) or 0 (verbose off) in group 13.
    ''' </summary>
    Public Function Test_Corriente_PANEL_ModoVerboso(ByVal activado As Boolean) As Boolean
        Dim resp() As Byte
        Try
            If activado Then
                resp = Enviar_Telemando(TEST_MPPT, MPPT_MODO_VERBOSO_ON)
            Else
                resp = Enviar_Telemando(TEST_MPPT, MPPT_MODO_VERBOSO_OFF)
            End If
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test panel verboso: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The flag chooses subcommand 1 (verbose on) or 0 (verbose off) in group 5.
    ''' </summary>
    Public Function Test_DIPS_ModoVerboso(activado As Boolean) As Boolean
        Dim resp() As Byte
        Try
            If activado Then
                resp = Enviar_Telemando(TEST_MINIDIP, MINIDIP_MODO_VERBOSO_ON)
            Else
                resp = Enviar_Telemando(TEST_MINIDIP, MINIDIP_MODO_VERBOSO_OFF)
            End If
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test dips verboso: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The flag chooses subcommand 1 (verbose on) or 0 (verbose off) in group 9.
    ''' </summary>
    Public Function Test_IR_ModoVerboso(ByVal activado As Boolean) As Boolean
        Dim resp() As Byte
        Try
            If activado Then
                resp = Enviar_Telemando(TEST_IRDA, IRDA_MODO_VERBOSO_ON)
            Else
                resp = Enviar_Telemando(TEST_IRDA, IRDA_MODO_VERBOSO_OFF)
            End If
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test irda verboso: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends RTC_GETDATETIME and checks only the status byte. Any date and time bytes in the reply
    ''' are neither read nor returned by this function.
    ''' </summary>
    Public Function Test_RTC_GetDatetime() As Boolean
        Dim resp() As Byte
        Try
            resp = Enviar_Telemando(TEST_RTC, RTC_GETDATETIME)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test dips verboso: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' CuatroG selects group 16 or group 14, and activado selects verbose on or off. The PIN goes
    ''' out only when switching on; switching off sends no payload.
    ''' </summary>
    Public Function Test_gsm_4G_ModoVerboso(activado As Boolean, CuatroG As Boolean, Optional Pin As Short = 1111) As Boolean
        'Indicamos que activamos el 4G
        Dim resp() As Byte
        Try
            If activado Then
                Dim Datos(1) As Byte
                ' The PIN is split high byte first. The default 1111 gives 1111 \ 256 = 4 and 1111
                ' Mod 256 = 87, so the payload is {4, 87}. Any negative Pin makes one of the two
                ' parts negative, CByte then throws OverflowException, and the Catch below reports
                ' it.
                Datos(0) = CByte(Pin \ 256)
                Datos(1) = CByte(Pin Mod 256)
                If CuatroG Then
                    resp = Enviar_Telemando(TEST_4G, _4G_VERBOSO_ON, Datos)
                Else
                    resp = Enviar_Telemando(TEST_GSM, GSM_VERBOSO_ON, Datos)
                End If
            Else
                ' Switching off sends no PIN bytes, only the group and subcommand.
                If CuatroG Then
                    resp = Enviar_Telemando(TEST_4G, _4G_VERBOSO_OFF)
                Else
                    resp = Enviar_Telemando(TEST_GSM, GSM_VERBOSO_OFF)
                End If
            End If
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test GSM/4G: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same PIN encoding and on/off handling as Test_gsm_4G_ModoVerboso, but always in group 17,
    ''' with no choice of group.
    ''' </summary>
    Public Function Test_4G_LP_ModoVerboso(activado As Boolean, Optional Pin As Short = 1111) As Boolean
        'Indicamos que activamos el 4G
        Dim resp() As Byte
        Try
            If activado Then
                Dim Datos(1) As Byte
                Datos(0) = CByte(Pin \ 256)
                Datos(1) = CByte(Pin Mod 256)
                resp = Enviar_Telemando(TEST_4G_LP, _4G_LP_VERBOSO_ON, Datos)
            Else
                resp = Enviar_Telemando(TEST_4G_LP, _4G_LP_VERBOSO_OFF)
            End If
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test GSM/4G: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function


    Public Function Test_4G_LP_EnviarSMS(numero As String) As Boolean
        Dim resp() As Byte
        Try
            ' buffer(numero.Length) declares Length + 1 bytes: one length byte plus one byte per
            ' character.
            Dim buffer(numero.Length) As Byte

            ' A string longer than 255 characters makes CByte throw, and a Nothing string throws
            ' when Length is read. Both cases land in the Catch, which shows a fixed message
            ' without the exception text and returns False.
            buffer(0) = CByte(numero.Length)

            ' Character i - 1 is stored at byte i. An empty string skips the loop and sends the
            ' single byte {0}.
            For i As Byte = 1 To numero.Length
                ' Val returns a digit character's numeric value and returns 0 for a character such
                ' as '+' or a letter. For example, "612" becomes {3, 6, 1, 2}.
                buffer(i) = CByte(Val(numero(i - 1)))
            Next

            resp = Enviar_Telemando(TEST_4G_LP, _4G_LP_ENVIAR_SMS, buffer)
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test 4g enviar sms", MsgBoxStyle.Critical, "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The flag chooses subcommand 1 (verbose on) or 0 (verbose off) in group 15, with the same
    ''' reply check as the other verbose toggles.
    ''' </summary>
    Public Function Test_iridium_ModoVerboso(activado As Boolean) As Boolean
        Dim resp() As Byte
        Try
            If activado Then
                resp = Enviar_Telemando(TEST_IRIDIUM, IRIDIUM_VERBOSO_ON)
            Else
                resp = Enviar_Telemando(TEST_IRIDIUM, IRIDIUM_VERBOSO_OFF)
            End If
            If resp Is Nothing Then
                Return False
            End If
            If resp.Length > POS_RESULTADO AndAlso resp(POS_RESULTADO) = RESPUESTA_OK Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox("Error test Iridium: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function

End Module
