' Test bench shared by every test: the beacon stand-in on a pty, and Test B360 started as the Mono
' launcher starts it (its own entry point, the DataReceived pump), with the operator's hands: clicks,
' lines typed into the stand-in and answers to the program's dialogs.
Imports System.Reflection
Imports System.Threading
Imports Test_B360

<CollectionDefinition("Banco")>
Public Class ColeccionBanco
    Implements ICollectionFixture(Of Banco)
End Class

Public Class Banco
    Implements IDisposable

    Public Const PUERTO As String = "/dev/ttyUSB_COM7"
    Public ReadOnly Form As frmMain
    ''' <summary>Textos de los diálogos contestados, en orden.</summary>
    Public ReadOnly Dialogos As New List(Of String)
    Public ReadOnly Respuestas As New Queue(Of DialogResult)
    Public ReadOnly AlArrancar As New Dictionary(Of String, Object)
    Private ReadOnly mBaliza As Process
    Private ReadOnly mSalidaBaliza As New Text.StringBuilder

    Public Sub New()
        mBaliza = Process.Start(New ProcessStartInfo("mono", "Baliza.exe " & PUERTO & " 123456 20 24") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        AddHandler mBaliza.OutputDataReceived, Sub(s, e)
                                                   SyncLock mSalidaBaliza
                                                       mSalidaBaliza.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        mBaliza.BeginOutputReadLine()
        Esperar(Function() SalidaBaliza.Contains("Baliza lista"), 10)

        Global.Test_B360.My.MySettings.Default.VersionHw = 7
        Global.Test_B360.My.MySettings.Default.SubversionHw = 3
        Global.Test_B360.My.MySettings.Default.NumSerie = 4321
        Dim programa As New Thread(Sub() MonoSerie.Lanzador.Main(New String() {})) With {.IsBackground = True}
        programa.SetApartmentState(ApartmentState.STA)
        programa.Start()
        Esperar(Function() Application.OpenForms.OfType(Of frmMain).Any(Function(f) f.IsHandleCreated AndAlso f.Visible), 20)
        Form = Application.OpenForms.OfType(Of frmMain).First()
        Esperar(Function() Form.nudAnoFabricacion.Value > 0)
        EnUI(Sub()
                 AlArrancar("ano") = Form.nudAnoFabricacion.Value
                 AlArrancar("semana") = Form.nudSemanaFabricacion.Value
                 AlArrancar("version") = Form.nudVersionHardware.Value
                 AlArrancar("numserie") = Form.nudNumSerie.Value
                 AlArrancar("tramas") = Form.txtTramasConfiguracion.Text
             End Sub)
        Dim contestador As New Thread(AddressOf Contestar) With {.IsBackground = True}
        contestador.Start()
    End Sub

    Public ReadOnly Property SalidaBaliza As String
        Get
            SyncLock mSalidaBaliza
                Return mSalidaBaliza.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>Contesta cada diálogo del programa (mensajes, guardar fichero) con la siguiente respuesta de la cola.</summary>
    Private Sub Contestar()
        Do
            Thread.Sleep(50)
            Try
                For Each dialogo As Form In Application.OpenForms.Cast(Of Form).ToArray().Where(Function(f) f.Modal AndAlso f.Visible)
                    Dim campo As FieldInfo = dialogo.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                    Dim texto As String = If(campo Is Nothing, dialogo.Text, campo.GetValue(dialogo))
                    Dim respuesta As DialogResult = If(Respuestas.Count > 0, Respuestas.Dequeue(), DialogResult.OK)
                    SyncLock Dialogos
                        Dialogos.Add(texto)
                    End SyncLock
                    If campo Is Nothing AndAlso respuesta = DialogResult.OK AndAlso dialogo.AcceptButton IsNot Nothing Then
                        dialogo.Invoke(Sub() dialogo.AcceptButton.PerformClick())
                    Else
                        dialogo.Invoke(Sub() dialogo.DialogResult = respuesta)
                    End If
                Next
            Catch ex As Exception
            End Try
        Loop
    End Sub

    Public Function EnUI(Of T)(funcion As Func(Of T)) As T
        Return Form.Invoke(funcion)
    End Function

    Public Sub EnUI(accion As Action)
        Form.Invoke(accion)
    End Sub

    ''' <summary>Espera hasta que se cumpla la condición, comprobada en el hilo de la ventana.</summary>
    Public Function Esperar(condicion As Func(Of Boolean), Optional segundos As Integer = 5) As Boolean
        Dim limite As Date = Now.AddSeconds(segundos)
        Do
            If If(Form Is Nothing, condicion(), EnUI(condicion)) Then Return True
            If Now > limite Then Return False
            Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>
    ''' Pulsa un control como el operador (su pestaña a la vista), contesta los diálogos con las
    ''' respuestas dadas y espera a que su manejador acabe.
    ''' </summary>
    Public Sub Pulsar(control As Control, ParamArray respuestas() As DialogResult)
        SyncLock Dialogos
            Dialogos.Clear()
        End SyncLock
        Array.ForEach(respuestas, Sub(r) Me.Respuestas.Enqueue(r))
        Dim hecho = Form.BeginInvoke(Sub()
                                         Dim padre As Control = control.Parent
                                         While padre IsNot Nothing AndAlso TypeOf padre IsNot TabPage
                                             padre = padre.Parent
                                         End While
                                         If padre IsNot Nothing Then Form.tabControlTEST.SelectedTab = padre
                                         If TypeOf control Is LinkLabel Then
                                             Dim link As LinkLabel = control
                                             GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
                                         ElseIf TypeOf control Is TrackBar Then
                                             GetType(Control).GetMethod("OnMouseUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(control, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
                                         ElseIf TypeOf control Is CheckBox Then
                                             CType(control, CheckBox).Checked = Not CType(control, CheckBox).Checked
                                         Else
                                             CType(control, Button).PerformClick()
                                         End If
                                     End Sub)
        Assert.True(hecho.AsyncWaitHandle.WaitOne(60000), "El manejador no acaba")
        Thread.Sleep(100)
    End Sub

    ''' <summary>Espera a que la baliza haya recibido la trama (bytes en decimal separados por espacios).</summary>
    Public Sub Recibida(trama As String)
        Assert.True(Esperar(Function() SalidaBaliza.Contains("<- " & trama)), "Trama no recibida: " & trama)
    End Sub

    ''' <summary>Una línea que la baliza envía al programa.</summary>
    Public Sub Linea(texto As String)
        mBaliza.StandardInput.WriteLine(texto)
        mBaliza.StandardInput.Flush()
        Thread.Sleep(150)
    End Sub

    ''' <summary>Bytes que la baliza envía tal cual, sin fin de línea, por su extremo de la línea serie.</summary>
    Public Sub Bytes(datos As Byte())
        Using linea As New IO.FileStream(IO.Path.Combine(IO.Path.GetTempPath(), "baliza_" & mBaliza.Id), IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite)
            linea.Write(datos, 0, datos.Length)
        End Using
        Thread.Sleep(150)
    End Sub

    Public ReadOnly Property Log As String
        Get
            Return EnUI(Function() Form.rtbTestEnCurso.Text)
        End Get
    End Property

    ''' <summary>"verde", "rojo" o "" según la marca de test que muestra la imagen.</summary>
    Public Function Marca(pbox As PictureBox) As String
        Return EnUI(Function()
                        If pbox.BackgroundImage Is Nothing Then Return ""
                        Return If(CType(pbox.BackgroundImage, Bitmap).GetPixel(1, 1).G > 128, "verde", "rojo")
                    End Function)
    End Function

    ''' <summary>Puerto de la baliza abierto y baliza en modo test.</summary>
    Public Sub ModoTest()
        If EnUI(Function() Form.btnConectarComs.Text) = "CONECTAR" Then
            EnUI(Sub() Form.cmbPuertoPC.SelectedItem = PUERTO)
            Pulsar(Form.btnConectarComs)
        End If
        If Not EnUI(Function() Form.tabControlTEST.Enabled) Then Pulsar(Form.btnTestOn)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            EnUI(Sub() Form.Close())
        Catch ex As Exception
        End Try
        mBaliza.StandardInput.Close()
        mBaliza.WaitForExit(5000)
    End Sub
End Class
