' Stand-in for the B360 beacon (a device that is not on this machine). It makes a virtual serial line
' (a pty pair through socat), whose program end is linked at a name that Mono lists and ConectarCom
' accepts, answers each frame that Test B360 sends as the beacon's frame protocol says, and sends each
' line typed on its standard input to the program as a beacon line ending in CRLF.
' Use: mono Baliza.exe [link (/dev/ttyUSB_COM9)] [serial number] [week] [year]
Imports System.IO

Module Baliza
    Const TIPO_LECTURA As Byte = 0
    Const TIPO_ESCRITURA As Byte = 1
    Const DIR_NUM_SERIE As Integer = &HFFE6

    ' Memoria de la baliza: dirección -> byte. Las tramas de escritura la llenan y las de lectura la leen.
    Private ReadOnly mMemoria As New Dictionary(Of Integer, Byte)
    Private mLinea As FileStream

    Function Main(args() As String) As Integer
        Dim enlace As String = If(args.Length > 0, args(0), "/dev/ttyUSB_COM9")
        Dim numSerie As Integer = If(args.Length > 1, CInt(args(1)), 1)
        mMemoria(DIR_NUM_SERIE) = CByte((numSerie >> 16) And &HFF)
        mMemoria(DIR_NUM_SERIE + 1) = CByte((numSerie >> 8) And &HFF)
        mMemoria(DIR_NUM_SERIE + 2) = CByte(numSerie And &HFF)
        mMemoria(DIR_NUM_SERIE + 3) = CByte(If(args.Length > 2, args(2), 1))
        mMemoria(DIR_NUM_SERIE + 4) = CByte(If(args.Length > 3, args(3), Now.Year - 2000))

        Dim extremo As String = Path.Combine(Path.GetTempPath(), "baliza_" & Process.GetCurrentProcess().Id)
        Dim socat As Process = Process.Start(New ProcessStartInfo("socat", "pty,link=" & enlace & ",raw,echo=0 pty,link=" & extremo & ",raw,echo=0") With {.UseShellExecute = False})
        Try
            Dim limite As Date = Now.AddSeconds(5)
            While Not File.Exists(extremo) OrElse Not File.Exists(enlace)
                If Now > limite OrElse socat.HasExited Then
                    Console.Error.WriteLine("No se ha podido crear la línea serie " & enlace)
                    Return 1
                End If
                Threading.Thread.Sleep(50)
            End While
            mLinea = New FileStream(extremo, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Dim lector As New Threading.Thread(AddressOf LeerTramas) With {.IsBackground = True}
            lector.Start()
            Console.WriteLine("Baliza lista en " & enlace & ". Escriba las líneas que envía la baliza; fin con Ctrl+D.")

            Dim linea As String = Console.ReadLine()
            While linea IsNot Nothing
                Enviar(Text.Encoding.UTF8.GetBytes(linea & vbCrLf))
                linea = Console.ReadLine()
            End While
            Return 0
        Finally
            If Not socat.HasExited Then socat.Kill()
            File.Delete(enlace)
        End Try
    End Function

    Private Sub Enviar(datos() As Byte)
        SyncLock mMemoria
            mLinea.Write(datos, 0, datos.Length)
            mLinea.Flush()
        End SyncLock
    End Sub

    ''' <summary>Junta los bytes recibidos y contesta cada trama completa que empieza por '@'.</summary>
    Private Sub LeerTramas()
        Dim recibido As New List(Of Byte)
        Dim bloque(255) As Byte
        Do
            Dim n As Integer = mLinea.Read(bloque, 0, bloque.Length)
            If n <= 0 Then Exit Do
            recibido.AddRange(bloque.Take(n))
            Do
                Dim inicio As Integer = recibido.IndexOf(CByte(AscW("@")))
                If inicio < 0 Then recibido.Clear() : Exit Do
                recibido.RemoveRange(0, inicio)
                If recibido.Count < 5 OrElse recibido.Count < recibido(4) Then Exit Do
                If recibido(4) < 13 Then recibido.RemoveAt(0) : Continue Do
                Dim trama() As Byte = recibido.Take(recibido(4)).ToArray()
                recibido.RemoveRange(0, trama.Length)
                Dim respuesta() As Byte = Responder(trama)
                Console.WriteLine("<- " & String.Join(" ", trama) & vbLf & "-> " & String.Join(" ", respuesta))
                Enviar(respuesta)
            Loop
        Loop
    End Sub

    ''' <summary>
    ''' La respuesta a una trama: '#', el mismo modelo, longitud, bytes 5 a 9 de la petición, resultado
    ''' (1 correcto, 0 error), los datos leídos y el CRC. Una trama con CRC erróneo da error.
    ''' </summary>
    Function Responder(trama() As Byte) As Byte()
        Dim correcta As Boolean = CRC16(trama, trama.Length - 2) = trama(trama.Length - 2) * 256 + trama(trama.Length - 1)
        Dim direccion As Integer = trama(7) * 65536 + trama(8) * 256 + trama(9)
        Dim datos As New List(Of Byte)
        If correcta AndAlso trama(5) = TIPO_ESCRITURA Then
            For i = 0 To trama(10) - 1
                mMemoria(direccion + i) = trama(11 + i)
            Next
        ElseIf correcta AndAlso trama(5) = TIPO_LECTURA Then
            For i = 0 To trama(10) - 1
                datos.Add(If(mMemoria.ContainsKey(direccion + i), mMemoria(direccion + i), CByte(&HFF)))
            Next
        End If
        Dim respuesta As New List(Of Byte) From {CByte(AscW("#")), trama(1), trama(2), trama(3), CByte(13 + datos.Count)}
        respuesta.AddRange(trama.Skip(5).Take(5))
        respuesta.Add(If(correcta, 1, 0))
        respuesta.AddRange(datos)
        Dim crc As Integer = CRC16(respuesta.ToArray(), respuesta.Count)
        respuesta.Add(CByte(crc >> 8))
        respuesta.Add(CByte(crc And &HFF))
        Return respuesta.ToArray()
    End Function

    ''' <summary>CRC-16/MODBUS de los primeros n bytes.</summary>
    Function CRC16(datos() As Byte, n As Integer) As Integer
        Dim crc As Integer = &HFFFF
        For i = 0 To n - 1
            crc = crc Xor datos(i)
            For b = 1 To 8
                crc = If((crc And 1) = 1, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return crc
    End Function
End Module
