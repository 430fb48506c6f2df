' Stand-in for two serial-port gaps of Mono (see the README): Mono never raises SerialPort.DataReceived,
' and it cannot open a pty unless MonoPosixHelper's set_signal (DTR/RTS) is mapped to a no-op.
' Lanzador starts Test_B360 through its own entry point with both gaps covered; BombaSerie raises
' DataReceived on the open ports of the program's forms whenever bytes wait, as Windows does.
Imports System.IO
Imports System.IO.Ports
Imports System.Reflection

Public Module Lanzador
    <STAThread>
    Function Main(args() As String) As Integer
        If args.Contains("--configuracion") Then
            Console.WriteLine(ConfiguracionMono())
            Return 0
        End If
        ' Sin la configuración de Mono con set_signal anulado, se vuelve a lanzar con ella.
        If Environment.GetEnvironmentVariable("MONO_CONFIG") Is Nothing Then
            Dim inicio As New ProcessStartInfo("mono", """" & Assembly.GetExecutingAssembly().Location & """ " & String.Join(" ", args)) With {.UseShellExecute = False}
            inicio.EnvironmentVariables("MONO_CONFIG") = ConfiguracionMono()
            inicio.EnvironmentVariables("MONO_IOMAP") = "all"
            Dim programa As Process = Process.Start(inicio)
            programa.WaitForExit()
            Return programa.ExitCode
        End If
        BombaSerie.Iniciar()
        GetType(Test_B360.frmMain).Assembly.EntryPoint.Invoke(Nothing, New Object() {args})
        Return 0
    End Function

    ''' <summary>
    ''' Escribe en un fichero temporal una copia de /etc/mono/config en la que set_signal de
    ''' MonoPosixHelper es abs de libc (no hace nada), y devuelve su ruta.
    ''' </summary>
    Public Function ConfiguracionMono() As String
        Dim original As String = File.ReadAllText("/etc/mono/config")
        Dim i As Integer = original.IndexOf("<dllmap dll=""MonoPosixHelper""")
        Dim ruta As String = Path.Combine(Path.GetTempPath(), "mono-config-test-b360")
        File.WriteAllText(ruta, original.Insert(i, "<dllmap dll=""MonoPosixHelper""><dllentry dll=""libc.so.6"" name=""set_signal"" target=""abs""/></dllmap>" & vbLf & vbTab))
        Return ruta
    End Function
End Module

Public Module BombaSerie
    Private ReadOnly mDatosRecibidos As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(SerialDataReceivedEventArgs)}, Nothing)

    ''' <summary>Vigila en otro hilo los puertos serie de los formularios abiertos.</summary>
    Public Sub Iniciar()
        Dim hilo As New Threading.Thread(AddressOf Vigilar) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Private Sub Vigilar()
        Dim args As Object = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Object() {SerialData.Chars}, Nothing)
        Do
            Threading.Thread.Sleep(20)
            Try
                For Each formulario As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    For Each campo In formulario.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).Where(Function(c) c.FieldType Is GetType(SerialPort))
                        Dim puerto As SerialPort = campo.GetValue(formulario)
                        If puerto IsNot Nothing AndAlso puerto.IsOpen AndAlso puerto.BytesToRead > 0 Then mDatosRecibidos.Invoke(puerto, {args})
                    Next
                Next
            Catch ex As Exception
                Console.WriteLine("BombaSerie: " & ex.Message)
            End Try
        Loop
    End Sub
End Module
