Imports System.Threading


Module modComunicaciones
    Public COLOR_ROJO As Color = Color.Red
    Public COLOR_VERDE As Color = Color.Green

    'Flag para indicar que existe conexión con el equipo remoto y se está realizando un proceso
    'de conexión y el programa ha encontrado un error de conexión no recuperable. Suele utilizarse para
    'que el proceso de conexión se aborte y la aplicación se actualice en concordancia.
    'Es responsabilidad del programador poner a False la variable.
    Public mvarProcesoConexionError As Boolean = False
    'Flag para indicar que se ha cancelado el proceso de recepción de datos, cuando se está esperando
    'recibir un dato. En general se usa para que el proceso de espera abandone la espera y puede avisar
    'al usuario del error antes de que se cumpla el tiempo máximo establecido para la respuesta.
    'Es responsabilidad del programador poner a False este Flag.
    Public mvarProcesoConexionCanceladoPorUsuario As Boolean = False

    'Util para acumular u informar datos recibidos
    Public mvarDatosRecibidosCOM() As Byte = {}     'Registro de bytes
    Public mvarDatosRecibidosCOMstr As String = ""   'Alternativa en formato string
    Public ReadOnly mvarCerrojoDatosRecibidosCOM As New Object   'Cerrojo del registro de bytes (el array se sustituye)

    'Rellena con los puertos disponibles el combo introducido
    Public Sub RellenarComboComs(ByRef combcoms As ComboBox)
        Try
            'Borrar combo
            combcoms.Items.Clear()

            'Enumerar los puertos
            For Each sp As String In My.Computer.Ports.SerialPortNames
                'Sacar los disponibles
                combcoms.Items.Add(sp)
            Next

            'Si hay puertos disponibles, seleccionar el primero
            If combcoms.Items.Count > 0 Then
                ' With no ports the combo stays empty and nothing is selected.
                combcoms.SelectedIndex = 0

            End If

        Catch ex As Exception
            MsgBox("Error: " & Err.Description, MsgBoxStyle.Critical, "Error")
        End Try

    End Sub


    ''' <summary>
    ''' Builds a 14-byte request plus any data, appends the CRC and waits up to 3000 ms. Returns
    ''' whatever EnviarTrama_EsperarRespuesta returns, or Nothing after an exception.
    ''' </summary>
    Public Function Enviar_Telemando(ByVal Subcomando As Byte, ByVal Accion As Byte, Optional ByVal Datostel() As Byte = Nothing) As Byte()

        Try

            'Definición de la trama
            Dim tramatx(13) As Byte
            'cabecera de la trama
            If frmMain.chkDispositivoSVM.CheckState = CheckState.Checked Then
                ' Bytes 1 to 3 follow the device type ticked on frmMain. Verificar_Trama accepts
                ' replies with either header.
                tramatx(1) = &H53
                tramatx(2) = &H56
                tramatx(3) = &H4D
            Else
                tramatx(1) = &H33
                tramatx(2) = &H36
                tramatx(3) = &H30
            End If

            tramatx(0) = &H40
            'Longitud de la trama
            tramatx(4) = &HE
            'Código trama
            tramatx(5) = &H3
            'Subcomand
            tramatx(6) = Subcomando
            'ID dispositivo
            tramatx(7) = &H0
            tramatx(8) = &H0
            tramatx(9) = &H0
            'Variables a enviar
            tramatx(10) = &H1
            'Parámetro de acción
            tramatx(11) = Accion

            'Si va acompañado de datos de telemando
            If Datostel IsNot Nothing Then
                'Longitud total de la trama
                tramatx(4) += Datostel.Length
                'Longitud datos
                tramatx(10) += Datostel.Length
                ' Bytes 4 and 10 are Bytes, so a total above 255 raises an overflow and the Catch
                ' returns Nothing. The data overwrite bytes 12 onward and the frame grows by their
                ' count, so the CRC again lands in the last two bytes. Example: 4 data bytes give
                ' an 18-byte frame with length byte 18.
                ReDim Preserve tramatx(tramatx.Length + Datostel.Length - 1)
                Array.Copy(Datostel, 0, tramatx, 12, Datostel.Length)
            End If

            ' limite is an inclusive index, so the CRC covers every byte except the last two,
            ' where it is then written. For a 14-byte frame that is bytes 0 to 11, with the CRC in
            ' 12 and 13.
            CalcularCRC16(tramatx, tramatx.Length - 3, True)

            'Enviar y esperar respuesta
            Return EnviarTrama_EsperarRespuesta(tramatx, 3000)
        Catch es As Exception
            MsgBox("Error al enviar trama: " & es.Message, MsgBoxStyle.Critical)

            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Función estándar para enviar trama serie y esperar respuesta
    ''' </summary>
    ''' <param name="TramaIn">trama a enviar</param>
    ''' <param name="MAX_RETARDO_COMUNICACIONES">tiempo máximo de espera</param>
    Public Function EnviarTrama_EsperarRespuesta(ByVal TramaIn() As Byte, _
                    Optional ByVal MAX_RETARDO_COMUNICACIONES As Integer = 3000) As Byte()

        On Error GoTo salidaError
        Dim GatoInicioTramaIn As Integer = 0
        ' Drops bytes left over from an earlier exchange before sending.
        ReDim mvarDatosRecibidosCOM(-1)
        Dim RespuestaTrama() As Byte = Nothing
        Dim VerificacionOK As Boolean = False

        If TramaIn.Length = 0 Then
            Return Nothing
        End If

        'Por si acaso
        mvarProcesoConexionCanceladoPorUsuario = False
        mvarProcesoConexionError = False

        Dim Retardo As Date
        ' Timeout and a verified reply both jump to TerminarBucle and leave the For as well, so a
        ' second send only happens after EnviarTramaXserial returned False.
        For ReintentosEnvio = 1 To 2

            Console.WriteLine(vbCrLf + vbCrLf + ">>>> envío nueva trama y espero respuesta")
            RespuestaTrama = Nothing
            If EnviarTramaXserial(TramaIn) = True Then
                Retardo = DateAndTime.Now.AddMilliseconds(MAX_RETARDO_COMUNICACIONES)

                Dim c As Integer = 0
                'Enviar respuesta
                Do
                    ' The error flag only ends the wait from the second pass on. DoEvents lets
                    ' other UI event handlers run while this loop waits.
                    c += 1
                    'Por si acaso
                    Application.DoEvents()

                    'Salir por Timeout
                    If (mvarProcesoConexionError And c >= 2) _
                        Or DateAndTime.Now > Retardo Then
                        Console.WriteLine(vbCrLf + " Salgo por TIMEOUT!!!")
                        'Sin respuesta verificada: lo recibido no vale como respuesta
                        RespuestaTrama = Nothing
                        GoTo TerminarBucle
                    End If
                    'Si se cancela el proceso, salir
                    If mvarProcesoConexionCanceladoPorUsuario Then
                        ' Returns the data gathered so far, which may be Nothing or an unverified
                        ' partial frame.
                        Return RespuestaTrama
                    End If

                    'Si la comunicación serie está abierta, recomponer la respuesta
                    SyncLock (mvarCerrojoDatosRecibidosCOM) 'carga sincronizada
                        ' Each received chunk is appended once and the buffer emptied, so no byte
                        ' is read twice. If no '#' has arrived, all collected bytes are discarded.
                        ' Otherwise the start is the first '#'.
                        If mvarDatosRecibidosCOM.Length > 0 Then

                            'Si ya hay antes datos recibidos, añadirlos a la cola
                            RespuestaTrama = If(RespuestaTrama Is Nothing, mvarDatosRecibidosCOM, RespuestaTrama.Concat(mvarDatosRecibidosCOM).ToArray)
                            'Vaciar buffer receptor temporal. Ya ha sido agregado a la cola
                            ReDim mvarDatosRecibidosCOM(-1)

                            'Buscar inicio de trama
                            If Not RespuestaTrama.Contains(&H23) Then
                                'Si no hay inicio de trama, vaciar respuesta
                                RespuestaTrama = Nothing
                            Else
                                'Sí hay inicio de trama localizar donde.
                                GatoInicioTramaIn = Array.IndexOf(RespuestaTrama, CByte(&H23))

                            End If

                        End If
                    End SyncLock

                    'Analizar si se ha encontrado el '#' de inicio y si ya se tienen los datos completos
                    If Not IsNothing(RespuestaTrama) Then
                        ' The byte at start+4 (declared frame length) must exist, and then at
                        ' least that many bytes must follow from the '#'. Example: '#' at index 3
                        ' with length 14 needs 17 bytes.
                        If RespuestaTrama.Length > GatoInicioTramaIn + 5 _
                            AndAlso RespuestaTrama.Length >= GatoInicioTramaIn + RespuestaTrama(GatoInicioTramaIn + 4) Then

                            Console.WriteLine(vbCrLf & " >>> GATO:" & GatoInicioTramaIn & _
                                        "  Longitud: " & RespuestaTrama.Length)
                            Console.WriteLine(vbCrLf & " ======> Respuesta: " & String.Join(", ", RespuestaTrama.Select(Function(b) b.ToString())))

                            ' Verificarla y según el tipo de alarma
                            RespuestaTrama = FiltrarInicioTrama_VerificarTrama(RespuestaTrama, TramaIn, VerificacionOK)

                            'Verificación incorrecta. Seguir a la espera.
                            If VerificacionOK = False Then
                                Console.WriteLine(vbCrLf & " --> ERROR VERIFICACIÓN TRAMA (respuesta):" & String.Join(", ", RespuestaTrama.Select(Function(b) b.ToString())))
                                Application.DoEvents()
                                Continue Do
                            End If


                            GoTo TerminarBucle 'Salir del bucle !!
                        End If
                    End If
                Loop
            Else
                MsgBox("No se ha podido enviar la petición solicitada. Revise el canal de comunicaciones", MsgBoxStyle.Exclamation, MsgBoxResult.Ok)

            End If
        Next

TerminarBucle:
        'Salir
        Return RespuestaTrama

salidaError:
        Console.WriteLine("Error: " & Err.Number & " ==> " & Err.Description)
        ' Error 5 sets the flag and resumes at the next statement, so the wait loop ends at its
        ' next timeout check. Any other error returns whatever has been collected.
        If Err.Number = 5 Then
            mvarProcesoConexionError = True
            Resume Next
        End If

        Return RespuestaTrama
    End Function


    Public Function EnviarTramaXserial(ByVal Trama() As Byte) As Boolean

        Try
            ' Verificar si el puerto en serie está abierto
            If frmMain.comPC.IsOpen Then
                ' An empty frame counts as sent without touching the port. Otherwise pending input
                ' is discarded first, so stale bytes are not taken as the reply to this frame.
                If Trama.Length = 0 Then
                    Return True
                End If

                ' Deshechar cualquier dato en el buffer de entrada y salida del puerto
                frmMain.comPC.DiscardInBuffer()
                frmMain.comPC.DiscardOutBuffer()

                ' Escribir la trama en el puerto serie
                frmMain.comPC.Write(Trama, 0, Trama.Length)

                Return True
            Else
                MsgBox("No existe conexión con el destinatario.", MsgBoxStyle.Information, "Sin Conexión")
                Return False
            End If
        Catch ex As Exception
            ' Manejar cualquier excepción que pueda ocurrir
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Private Function Verificar_Trama(ByVal trama() As Byte, ByVal respuesta() As Byte) As Boolean

        Try

            ' And binds tighter than Or, so this accepts either a "#360" or a "#SVM" header. None
            ' of these operators short-circuit, so a reply shorter than 10 bytes raises an
            ' exception and ends in the Catch.
            If respuesta(0) = &H23 And respuesta(1) = &H33 And respuesta(2) = &H36 And respuesta(3) = &H30 Or respuesta(0) = &H23 And respuesta(1) = &H53 And respuesta(2) = &H56 And respuesta(3) = &H4D Then
                ' The reply must echo the request's frame code, subcommand and device ID (bytes 5
                ' to 9). It must also declare a length of at least its own size minus one.
                If respuesta(4) >= respuesta.Length - 1 And trama(5) = respuesta(5) And trama(6) = respuesta(6) And trama(7) = respuesta(7) And trama(8) = respuesta(8) And trama(9) = respuesta(9) Then
                    ' A CRC mismatch reaches no Return and yields the default False.
                    If VerificarCRC16(respuesta) Then
                        Return True
                    End If

                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Estandarizar tramas recibidas por el dispositivo
    ''' </summary>
    ''' <returns>Trama filtrada de basura, aunque con longitud mayor.</returns>
    Public Function FiltrarInicioTrama_VerificarTrama(ByVal tramaRespuesta() As Byte, ByVal TramaOriginal() As Byte, ByRef VerficacionOk As Boolean) As Byte()
        Try

            VerficacionOk = False
            Dim StrTrama As String = ""
            ' ASCII decoding gives one character per byte, so positions found in the string match
            ' positions in the byte array.
            StrTrama = System.Text.Encoding.ASCII.GetString(tramaRespuesta)
            Dim PuntoInicioTrama As Integer
            Dim TramaFiltrada() As Byte

            'Buscar el inicio de la trama localizando #360 o #SVM
            If StrTrama.Contains("#360") Then
                ' When both markers are present, "#360" is the one located, whichever comes first.
                PuntoInicioTrama = InStr(StrTrama, "#360")
            ElseIf StrTrama.Contains("#SVM") Then
                PuntoInicioTrama = InStr(StrTrama, "#SVM")
            Else
                Return tramaRespuesta
            End If

            'trama encontrada?
            If PuntoInicioTrama > 0 Then
                'extraer la longitud de la trama válida
                'desde el inicio localizado
                If PuntoInicioTrama >= 1 AndAlso tramaRespuesta.Length >= PuntoInicioTrama + tramaRespuesta(PuntoInicioTrama + 4 - 1) - 1 Then

                    ' PuntoInicioTrama comes from InStr and is 1-based, so the length byte sits at
                    ' 0-based index PuntoInicioTrama+3, and this is the 0-based index of the
                    ' frame's last byte. Example: "#360" at index 2 gives PuntoInicioTrama 3; with
                    ' length byte 14 the frame spans indices 2 to 15.
                    Dim PosicionEOT As Integer = PuntoInicioTrama + tramaRespuesta(PuntoInicioTrama + 4 - 1) - 2

                    'Filtrar la trama
                    If PosicionEOT <= tramaRespuesta.Length Then

                        'Copiar origen
                        TramaFiltrada = New Byte(tramaRespuesta(PuntoInicioTrama + 4 - 1) - 1) {}
                        Array.Copy(tramaRespuesta, PuntoInicioTrama - 1, TramaFiltrada, 0, tramaRespuesta(PuntoInicioTrama + 4 - 1))

                        'Nueva verificación
                        If Verificar_Trama(TramaOriginal, TramaFiltrada) Then
                            VerficacionOk = True
                            'Ok
                            Return TramaFiltrada
                        Else
                            'Algo va mal... En teoría me faltan datos.

                            'Devolver resto por si faltan datos por llegar
                            TramaFiltrada = New Byte(tramaRespuesta.Length - PosicionEOT - 2) {}
                            ' Whatever follows the rejected frame is kept, so the wait loop can
                            ' look for a later frame in it. A frame ending at the last byte leaves
                            ' an empty array.
                            Array.Copy(tramaRespuesta, PosicionEOT + 1, TramaFiltrada, 0, tramaRespuesta.Length - PosicionEOT - 1)
                            Return TramaFiltrada

                        End If
                    Else
                        'Me faltan datos. Devolver la original
                        Return tramaRespuesta
                    End If
                Else
                    'Algo está mal. Devolver resto
                    Dim tramaResto(tramaRespuesta.Length - PuntoInicioTrama) As Byte
                    ' Not enough bytes yet. Everything before the marker is dropped and the rest
                    ' is kept until more data arrive.
                    Array.Copy(tramaRespuesta, PuntoInicioTrama - 1, tramaResto, 0, tramaRespuesta.Length - PuntoInicioTrama + 1)
                    Return tramaResto

                End If

            Else
                Return tramaRespuesta
            End If

        Catch ex As Exception
            ' On any exception the input comes back unchanged with VerficacionOk False.
            Return tramaRespuesta

        End Try
    End Function


    Public Function CalcularCRC16(ByRef trama() As Byte, ByVal limite As Integer, ByVal AddCRC_Trama As Boolean) As UShort
        Try

            ' A limit past the end is clamped to the last index.
            If trama.Length < limite Then
                limite = trama.Length - 1
            End If

            ''''''
            'CRC16_MODBUS Version 1.0.0 11/06/2015
            ''''''
            'Mantener longitudes de datos
            Dim counter, Indice As Integer
            ' Bit 0 is cleared before the / division, so the division is exact and its Double
            ' result converts back without rounding.
            Dim CRC_salto, CRC As Long

            'Iniciar variable CRC
            CRC_salto = &HFFFF

            ' Planteamiento del calculo del CRC. Bucle calculo
            For Indice = 0 To limite
                ' Exclusive OR (XOR) del byte MSB con el Salto
                CRC_salto = (CRC_salto Xor trama(Indice))

                ' MODBUS usa 8 bit, siempre al derecha. Exactamente 8 veces.
                For counter = 0 To 7
                    'LSB 'Es necesaria la conversión...
                    CRC = CRC_salto And &H1

                    ' Desplazamientos y separa los empty bits.
                    CRC_salto = (CRC_salto And &HFFFE) / 2 And &H7FFF

                    ' A prueba de mensajes (* CRC_salto 0xA001 MSB) A partir de ahora
                    If (CRC > 0) Then
                        CRC_salto = CRC_salto Xor &HA001
                    End If

                Next
            Next

            'Añadir a la trama el valor CRC_salto
            If AddCRC_Trama = True Then
                ' Frames of 3 bytes or fewer get no CRC written, although the value is still
                ' returned.
                If trama.Length > 3 Then
                    'Extraer MSB y LSB, trama [-2] más significativo (MSB),[-1] el menos significativo (LSB)
                    Dim byteLSB, byteMSB As Byte
                    ' The high byte is stored first, at the second-to-last position.
                    ' VerificarCRC16 reads it back in the same order.
                    byteMSB = CRC_salto \ 256
                    byteLSB = CRC_salto Mod 256
                    trama(trama.Length - 2) = byteMSB
                    trama(trama.Length - 1) = byteLSB
                End If
            End If

            'Devolver valor CRC16
            Return CUShort(CRC_salto)

        Catch ex As Exception
            Console.WriteLine("Fallo CRC: " & ex.Message)
            Return 0
        End Try
    End Function


    Public Function VerificarCRC16(ByVal trama() As Byte) As Boolean
        Try

            Dim CRC_Calc As UShort = CalcularCRC16(trama, trama.Length - 3, False)

            ' Read high byte first, matching how CalcularCRC16 writes it.
            Dim CRC_Trama As UShort = trama(trama.Length - 2) * 256 + trama(trama.Length - 1)

            If CRC_Calc = CRC_Trama Then
                Return True

            Else
                Return False

            End If

        Catch ex As Exception
            Console.WriteLine("VerificarCRC16: " & ex.Message)
            Return False
        End Try

    End Function

    Public Function ConectarCom(ByRef COM As IO.Ports.SerialPort, ByVal Name As String, ByVal baudrate As Integer) As Boolean

        Try
            ' An open port is reported as connected without applying Name or baudrate.
            If COM.IsOpen Then
                Return True
            Else
                If InStr(Name, "COM") = 0 Then
                    MsgBox("Debe seleccionar un puerto serie válido", MsgBoxStyle.Exclamation)
                    Return False
                End If

            End If

            With COM

                'Configurar COM
                .PortName = Name
                .BaudRate = baudrate
                ' Parity and stop bits are not set here and keep the SerialPort's current values.
                .DataBits = 8

                .Handshake = System.IO.Ports.Handshake.None

                'Abrir COM
                Try

                    'Abrir COM
                    .Open()

                Catch ex As Exception
                    'Probar una segunda vez
                    Mi_Sleep(1000)
                    ' If this second attempt also fails, the outer Catch shows the error and
                    ' returns False.
                    .Open()

                End Try

                'Devolver estado
                Return .IsOpen
            End With

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Public Function DesconectarCom(ByRef COM As IO.Ports.SerialPort) As Boolean

        Try

            'Forzar desconexión si ya está cerrada
            If COM.IsOpen = False Then Return True

            'Vaciar la cola de datos recibidos
            COM.DiscardInBuffer()
            COM.DiscardOutBuffer()

            'Desconectar
            COM.Close()

            Return True

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    Public Sub Mi_Sleep(ByVal MiliSegundosIn As Integer)
        'Usar elegantemente
        Try

            Dim FechaInicio As Date = Now
            Dim FechaFin As Date = FechaInicio.AddMilliseconds(MiliSegundosIn)

            ' Busy-waits while pumping the message loop, so UI events are handled during the
            ' delay.
            While Now < FechaFin
                Try
                    Application.DoEvents()
                Catch es As Exception
                    'Nada que hacer.
                End Try
            End While
        Catch ex As Exception
            'Si se duerme en falso, problema suyo
        End Try

    End Sub


    Public Function FloatToBytes(ValorIn As Single) As Byte()
        Try
            ' BitConverter returns bytes in the machine's order, least significant first on
            ' little-endian systems.
            Return BitConverter.GetBytes(ValorIn)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Transformar valor Integer en array de bytes
    ''' </summary>
    Public Function Uint32ToBytes(ValorIn As Integer) As Byte()
        Try
            ' Negative values come out in two's complement.
            Return BitConverter.GetBytes(ValorIn)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function CorreccionDecimal(ByVal Entrada As String) As String
        Try
            'Correción unidades decimales
            Dim SeparadorLocal = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Dim SeparadorStr As String
            ' A '.' anywhere marks it as the separator; otherwise ',' is assumed. Every occurrence
            ' is then replaced with the culture's separator, so "3.5" becomes "3,5" where the
            ' local separator is ','.
            If InStr(Entrada, ".") > 0 Then
                SeparadorStr = "."
            Else
                SeparadorStr = ","
            End If

            If SeparadorStr <> SeparadorLocal Then
                Entrada = Replace(Entrada, SeparadorStr, SeparadorLocal)
            End If

            Return Entrada
        Catch ex As Exception
            Console.WriteLine("CorreccionDecimal: " & ex.Message)
            Return Entrada
        End Try

    End Function


End Module
