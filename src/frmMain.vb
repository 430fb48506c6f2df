' A form that prepares the hardware fields and configuration frame text, opens the PC serial port
' and collects what the device sends back. On load it fills both COM combos, sets the hardware
' fields from My.Settings, and reads three configuration files into the three text fields; the
' checkbox handler then rebuilds the frame text box from those fields. The connect button opens
' comPC at 38400 bps and enables the test controls. Each DataReceived event appends the raw bytes
' to a shared buffer under mvarCerrojoDatosRecibidosCOM. When processing is on, it also builds up
' a text buffer and passes each CR-terminated piece to AnalizarTestEnCurso.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the text of "Test B360 basica.txt" as read at load, or stays empty if the file is
    ''' absent; the next two fields do the same for the pro and rhythm files.
    ''' </summary>
    Public mvarTextoConfBasica As String = ""
    Public mvarTextoConfPro As String = ""
    Public mvarTextoRitmos As String = ""
    Public mvarTeclasIRpulsadas As Integer = 0
    Public mvarAnteriorHora As String = ""

    Friend WithEvents lblNumSerie As Label
    Friend WithEvents nudSubversionHW As NumericUpDown
    Friend WithEvents btnLeerBaliza As Button
    Friend WithEvents nudVersionHardware As NumericUpDown
    Friend WithEvents pnlEscribirConfiguracion As Panel

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            'Puertos COM. PC y TELEMETRIA Y LOS RELLENAMOS
            Call Actualizar_Puertos_Com(Nothing, Nothing)
            'SOLO va a haber Telemetria
            chkDispositivoSVM.Checked = False
            ' The checkbox is cleared just above, so it ends up matching the setting; the SVM
            ' setting also hides the GPS timemark option.
            If My.Settings.DispositivoSVM = True Then
                chkGPSTimemark.Visible = False
                chkDispositivoSVM.Checked = True
            End If


            ' The serial number, manufacture week and year fields and the write panel start
            ' hidden.
            lblNumSerie.Visible = False
            nudNumSerie.Visible = False
            lblSemanaFabricacion.Visible = False
            nudSemanaFabricacion.Visible = False
            lblAnoFabricacion.Visible = False
            nudAnoFabricacion.Visible = False
            pnlEscribirConfiguracion.Visible = False
            btnLeerBaliza.Text = "Leer HW"
            btnGrabarBaliza.Text = "Escribir HW"

            ' DateDiff counts calendar week boundaries crossed since 1 January, so on 1 January
            ' the value is 0. A value outside the control's range throws, and the empty Catch then
            ' skips every later step of the load, including the file reads.
            nudSemanaFabricacion.Value = DateDiff(DateInterval.WeekOfYear, New DateTime(Date.Now.Year, 1, 1), DateTime.Now)
            ' Stores the year as an offset from 2000, so a year ending in 25 gives 25.
            nudAnoFabricacion.Value = Now.Year - 2000
            nudNumSerie.Value = My.Settings.NumSerie
            nudVersionHardware.Value = My.Settings.VersionHw
            nudSubversionHW.Value = My.Settings.SubversionHw


            'CARGAMOS LOS FICHEROS CON LA CONFIGURACION
            txtTramasConfiguracion.Text = ""
            ' The paths are built from the process's current directory, which may differ from the
            ' executable's folder.
            Dim mRutaConfiguracionBasica As String = My.Computer.FileSystem.CurrentDirectory() & "\Test B360 basica.txt"
            Dim mRutaConfiguracionPro As String = My.Computer.FileSystem.CurrentDirectory() & "\Test B360 pro.txt"
            Dim mRutaConfiguracionRitmos As String = My.Computer.FileSystem.CurrentDirectory() & "\Test B360 ritmos.txt"

            If IO.File.Exists(mRutaConfiguracionBasica) Then
                ' A missing file leaves its field empty, so ticking its box adds only a CRLF.
                mvarTextoConfBasica = IO.File.ReadAllText(mRutaConfiguracionBasica, System.Text.Encoding.UTF8)
            End If
            If IO.File.Exists(mRutaConfiguracionPro) Then
                mvarTextoConfPro = IO.File.ReadAllText(mRutaConfiguracionPro, System.Text.Encoding.UTF8)
            End If
            If IO.File.Exists(mRutaConfiguracionRitmos) Then
                mvarTextoRitmos = IO.File.ReadAllText(mRutaConfiguracionRitmos, System.Text.Encoding.UTF8)
            End If

            ' The texts are always added in the order basic, pro, rhythms, each followed by CRLF.
            If chkConfBasica.Checked Then txtTramasConfiguracion.Text += mvarTextoConfBasica & vbCrLf
            If chkConfPro.Checked Then txtTramasConfiguracion.Text += mvarTextoConfPro & vbCrLf
            If chkConfRitmos.Checked Then txtTramasConfiguracion.Text += mvarTextoRitmos & vbCrLf
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' One handler serves all three boxes and rebuilds the text from scratch, so unticking a box
    ''' removes its section.
    ''' </summary>
    Private Sub ChkConfBasica_CheckedChanged(sender As Object, e As EventArgs) Handles chkConfRitmos.CheckedChanged, chkConfPro.CheckedChanged, chkConfBasica.CheckedChanged
        Try
            txtTramasConfiguracion.Text = ""

            If chkConfBasica.Checked Then txtTramasConfiguracion.Text += mvarTextoConfBasica & vbCrLf
            If chkConfPro.Checked Then txtTramasConfiguracion.Text += mvarTextoConfPro & vbCrLf
            If chkConfRitmos.Checked Then txtTramasConfiguracion.Text += mvarTextoRitmos & vbCrLf
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Load calls this with Nothing arguments; either link label refreshes both combos.
    ''' </summary>
    Private Sub Actualizar_Puertos_Com(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkPuertoPC.LinkClicked, lnkPuertoTel.LinkClicked
        Try
            'Puertos COM. PC y TELEMETRIA Y LOS RELLENAMOS
            Call RellenarComboComs(cmbPuertoPC)
            Call RellenarComboComs(cmbPuertoTel)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnConectarComs_Click(sender As Object, e As EventArgs) Handles btnConectarComs.Click
        Try
            ' The button caption acts as the connection state, so both branches depend on the
            ' exact text "CONECTAR".
            If btnConectarComs.Text = "CONECTAR" Then
                'INTENTAMOS ABRIR EL PUERTO COM PRINCIPAL
                If cmbPuertoPC.SelectedIndex = -1 Then
                    MsgBox("Seleccione dos puertos COM válidos", vbInformation, "Error")
                    Exit Sub
                End If

                ' If the open fails, the caption and test controls stay unchanged.
                If ConectarCom(comPC, cmbPuertoPC.SelectedItem, 38400) = False Then
                    MsgBox("No se ha podido conectar con el puerto de PC", vbInformation, "Error")
                    Exit Sub
                Else
                    AppendTextoenColor(rtbTestEnCurso, vbCrLf & ">> PUERTO PC (" & comPC.PortName & ") ABIERTO 38400bps",
                                       System.Drawing.Color.Green)
                    btnConectarComs.Text = "DESCONECTAR"
                    tgbModoTest.Enabled = True
                    btnTestOn.Enabled = True
                    btnTestOFF.Enabled = True
                End If
            Else
                ' PortName is still readable after closing, so the log line can name the port.
                Call DesconectarCom(comPC)

                btnConectarComs.Text = "CONECTAR"
                AppendTextoenColor(rtbTestEnCurso, vbCrLf & ">> PUERTO PC (" & comPC.PortName & ") CERRADO!",
                                   System.Drawing.Color.Red)
                tgbModoTest.Enabled = False
                btnTestOFF.Enabled = False
                btnTestOn.Enabled = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub comPC_DataReceived(sender As Object, e As IO.Ports.SerialDataReceivedEventArgs) Handles comPC.DataReceived
        Try
            'RECIBIMOS POR EL PUERTO COM PRINCIPAL
            Dim mNumBtR As Integer = comPC.BytesToRead
            Dim mDatosRecibidos(mNumBtR - 1) As Byte
            Dim mDatosRecibidosSTR As String
            comPC.Read(mDatosRecibidos, 0, mNumBtR)

            ' The byte buffer is replaced by a new concatenated array, not changed in place. The
            ' lock keeps the read-concat-assign step whole against other code using the same lock.
            SyncLock mvarCerrojoDatosRecibidosCOM
                Try
                    ' A Nothing buffer starts as an empty array; the Catch repeats the same append
                    ' once.
                    If mvarDatosRecibidosCOM Is Nothing Then
                        mvarDatosRecibidosCOM = New Byte(-1) {}
                    End If
                    mvarDatosRecibidosCOM = mvarDatosRecibidosCOM.Concat(mDatosRecibidos).ToArray
                Catch ex As Exception
                    If mvarDatosRecibidosCOM Is Nothing Then
                        mvarDatosRecibidosCOM = New Byte(-1) {}
                    End If
                    mvarDatosRecibidosCOM = mvarDatosRecibidosCOM.Concat(mDatosRecibidos).ToArray
                End Try

                ' Each chunk is decoded on its own, with NUL characters stripped, for logging and
                ' for the text path.
                mDatosRecibidosSTR = System.Text.Encoding.UTF8.GetString(mDatosRecibidos).Replace(ControlChars.NullChar, "")
                ' Logs the chunk as decimal byte values, then the whole accumulated buffer.
                Console.WriteLine("Recibo    [" & mDatosRecibidos.Length & "] (" & DateAndTime.Now.ToString & "): " & String.Join(" ", mDatosRecibidos.[Select](Function(b) b.ToString())) & " ==> " & mDatosRecibidosSTR)
                If mvarDatosRecibidosCOM.Length > 0 Then Console.WriteLine("Acumulado [" & mvarDatosRecibidosCOM.Length & "] (" & DateAndTime.Now.ToString & "): " & String.Join(", ", mvarDatosRecibidosCOM.[Select](Function(b) b.ToString())))
            End SyncLock

            'Ver todos los datos recibidos sin procesar
            If chkVerTodo.Checked Then
                AppendTextoenColor(rtbTestEnCurso, mDatosRecibidosSTR, System.Drawing.Color.Yellow)
            End If
            If chkProcesarRespuestas.Checked Then

                'VIENE UNA TRAMA COMPLETA
                mvarDatosRecibidosCOMstr += mDatosRecibidosSTR
                ' Nothing is analysed until the accumulated text holds at least one CRLF.
                If mvarDatosRecibidosCOMstr.Contains(vbCrLf) Then
                    'LA CORTAMOS POR EL 0D (CHR(13))
                    Dim mTramaCompleta() As String = mvarDatosRecibidosCOMstr.Split(vbCr)

                    For i = 0 To mTramaCompleta.Length - 2
                        ' Every piece but the last is analysed: the last is a trailing incomplete
                        ' one, kept below until its line ending arrives, or the LF of the final
                        ' CRLF. The raw bytes passed are only this event's chunk, not the bytes of
                        ' that frame.
                        AnalizarTestEnCurso(mDatosRecibidos, mTramaCompleta(i))
                    Next

                    'QUITAMOS EL CR-LR
                    If Mid(mvarDatosRecibidosCOMstr, mvarDatosRecibidosCOMstr.Length - 1) <> vbCrLf Then
                        ' For example, "A\r\nB" splits into "A" and "\nB". "A" is analysed and
                        ' "\nB" is kept, so the next piece starts with LF.
                        mvarDatosRecibidosCOMstr = mTramaCompleta(mTramaCompleta.Length - 1)
                    Else
                        ' For example, "A\r\nB\r\n" splits into "A", "\nB" and "\n". The first two
                        ' are analysed and the buffer is cleared.
                        mvarDatosRecibidosCOMstr = ""
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure in this handler, including in AnalizarTestEnCurso, is shown in a message
            ' box.
            MsgBox("Error:" & ex.Message)
        End Try
    End Sub
End Class
