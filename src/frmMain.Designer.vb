Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmbPuertoPC As ComboBox
    Friend WithEvents lnkPuertoPC As LinkLabel
    Friend WithEvents cmbPuertoTel As ComboBox
    Friend WithEvents lnkPuertoTel As LinkLabel
    Friend WithEvents btnConectarComs As Button
    Friend WithEvents tgbModoTest As Syncfusion.Windows.Forms.Tools.ToggleButton
    Friend WithEvents comPC As IO.Ports.SerialPort
    Friend WithEvents comTel As IO.Ports.SerialPort
    Friend WithEvents btnEcho As Button
    Friend WithEvents btnGPSTestON_OFF As Button
    Friend WithEvents tabControlTEST As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents btnTestOn As Button
    Friend WithEvents btnTestOFF As Button
    Friend WithEvents chkGPSTestComunicaciones As CheckBox
    Friend WithEvents chkGPSAlimentacionON As CheckBox
    Friend WithEvents chkGPSTimemark As CheckBox
    Friend WithEvents chkGPSSincronizacionRTC As CheckBox
    Friend WithEvents lblDatetimeUTC As Label
    Friend WithEvents lblNumSatelites As Label
    Friend WithEvents lblCalidadGPS As Label
    Friend WithEvents lblPosicionGPSLat As Label
    Friend WithEvents sldPWM As TrackBar
    Friend WithEvents btnTestTemperatura As Button
    Friend WithEvents lblValorPWM As Label
    Friend WithEvents btnTestFotocelulaON As Button
    Friend WithEvents gauLux As Syncfusion.Windows.Forms.Gauge.DigitalGauge
    Friend WithEvents btnTestBluetooth As Button
    Friend WithEvents btnBluePowerON_OFF As Button
    Friend WithEvents txtMAC As TextBox
    Friend WithEvents chkBlueCambiarNombre As CheckBox
    Friend WithEvents chkBluePing As CheckBox
    Friend WithEvents Label4 As Label
    Friend WithEvents btnTestDisplay As Button
    Friend WithEvents nudAjusteBateria As NumericUpDown
    Friend WithEvents Label5 As Label
    Friend WithEvents btnTestAjustarBateria As Button
    Friend WithEvents btnBateriaModoVerbosoON_OFF As Button
    Friend WithEvents gauBateria As Syncfusion.Windows.Forms.Gauge.DigitalGauge
    Friend WithEvents lblBateriaValorAC As Label
    Friend WithEvents btnTestMemoria As Button
    Friend WithEvents btnTestCorriente_Leds As Button
    Friend WithEvents btnTestAjusteCorrienteLeds As Button
    Friend WithEvents nudAjusteCorrienteLeds As NumericUpDown
    Friend WithEvents gauCorrienteLeds As Syncfusion.Windows.Forms.Gauge.DigitalGauge
    Friend WithEvents Label6 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label9 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents lblPanelValorADC As Label
    Friend WithEvents nudAjusteCorrientePanel As NumericUpDown
    Friend WithEvents gauCorrientePanel As Syncfusion.Windows.Forms.Gauge.DigitalGauge
    Friend WithEvents btnTestCorrientePanel_ON_OFF As Button
    Friend WithEvents btnTestAjusteCorrientePanel As Button
    ''' <summary>
    ''' Crea los controles de la ventana principal: barra de puertos y modo test arriba, las pestañas
    ''' de test a la izquierda y el registro a la derecha.
    ''' </summary>
    Private Sub InitializeComponent()
        Me.comPC = New IO.Ports.SerialPort()
        Me.comTel = New IO.Ports.SerialPort()
        Me.sfdInforme = New SaveFileDialog() With {.Filter = "Informe (*.txt)|*.txt", .FileName = "Informe Test B360.txt"}
        Me.SuspendLayout()
        Me.Text = "Test B360"
        Me.ClientSize = New Size(1280, 660)
        Me.StartPosition = FormStartPosition.CenterScreen

        'Puertos, conexión y modo test
        Situar(New LinkLabel(), lnkPuertoPC, Me, "lnkPuertoPC", "Puerto PC", 8, 12)
        Situar(New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}, cmbPuertoPC, Me, "cmbPuertoPC", Nothing, 75, 8, 130, 24)
        Situar(New LinkLabel(), lnkPuertoTel, Me, "lnkPuertoTel", "Puerto Tel", 212, 12)
        Situar(New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}, cmbPuertoTel, Me, "cmbPuertoTel", Nothing, 280, 8, 130, 24)
        Situar(New Button(), btnConectarComs, Me, "btnConectarComs", "CONECTAR", 420, 5, 110, 30)
        Situar(New Button() With {.Enabled = False}, btnTestOn, Me, "btnTestOn", "TEST ON", 540, 5, 80, 30)
        Situar(New Button() With {.Enabled = False}, btnTestOFF, Me, "btnTestOFF", "TEST OFF", 625, 5, 80, 30)
        Situar(New Syncfusion.Windows.Forms.Tools.ToggleButton() With {.Enabled = False}, tgbModoTest, Me, "tgbModoTest", "MODO TEST", 710, 5, 95, 30)
        Situar(New Button(), btnEcho, Me, "btnEcho", "ECHO", 810, 5, 60, 30)
        Situar(New CheckBox(), chkVerTodo, Me, "chkVerTodo", "Ver todo", 880, 2)
        Situar(New CheckBox(), chkProcesarRespuestas, Me, "chkProcesarRespuestas", "Procesar respuestas", 880, 21)
        Situar(New CheckBox(), chkDispositivoSVM, Me, "chkDispositivoSVM", "Dispositivo SVM", 1030, 10)
        Situar(New Button(), btnIniciarTestCompleto, Me, "btnIniciarTestCompleto", "TEST COMPLETO", 1150, 5, 120, 30)

        'Registro del test
        Situar(New RichTextBox() With {.BackColor = Color.Black, .ForeColor = Color.White, .ReadOnly = True}, rtbTestEnCurso, Me, "rtbTestEnCurso", Nothing, 836, 44, 436, 584)
        Situar(New LinkLabel(), lnkBorrarRTBtest, Me, "lnkBorrarRTBtest", "Borrar", 836, 634)
        Situar(New LinkLabel(), lnkGuardarInforme, Me, "lnkGuardarInforme", "Guardar informe", 920, 634)

        'Pestañas de test
        Situar(New TabControl() With {.Enabled = False}, tabControlTEST, Me, "tabControlTEST", Nothing, 8, 44, 820, 610)
        Situar(New TabPage(), TabPage1, tabControlTEST, "TabPage1", "GPS y sensores", 0, 0)
        Situar(New TabPage(), TabPage2, tabControlTEST, "TabPage2", "Batería y corrientes", 0, 0)
        Situar(New TabPage(), tabVarios, tabControlTEST, "tabVarios", "Varios", 0, 0)
        Situar(New TabPage(), tabTestGSM, tabControlTEST, "tabTestGSM", "GSM / 4G / Iridium", 0, 0)
        Situar(New TabPage(), tabGrabarSN, tabControlTEST, "tabGrabarSN", "Grabar", 0, 0)

        'GPS y RTC
        Situar(New GroupBox(), GroupBox3, TabPage1, "GroupBox3", "GPS", 8, 8, 400, 260)
        Situar(New Button(), btnGPSTestON_OFF, GroupBox3, "btnGPSTestON_OFF", "Test GPS ON", 10, 20, 130, 28)
        Situar(New PictureBox(), pboxGPS, GroupBox3, "pboxGPS", Nothing, 150, 22, 24, 24)
        Situar(New CheckBox(), chkGPSAlimentacionON, GroupBox3, "chkGPSAlimentacionON", "Alimentación ON", 10, 56)
        Situar(New CheckBox(), chkGPSTestComunicaciones, GroupBox3, "chkGPSTestComunicaciones", "Comunicaciones", 10, 78)
        Situar(New CheckBox(), chkGPSTimemark, GroupBox3, "chkGPSTimemark", "Timemark", 10, 100)
        Situar(New CheckBox(), chkGPSSincronizacionRTC, GroupBox3, "chkGPSSincronizacionRTC", "Sincronización RTC", 10, 122)
        Situar(New PictureBox(), pboxRTC, GroupBox3, "pboxRTC", Nothing, 180, 120, 24, 24)
        Situar(New Label(), lblDatetimeRTC, GroupBox3, "lblDatetimeRTC", "Datetime RTC:", 180, 56, 210, 40)
        Situar(New Label(), lblDatetimeUTC, GroupBox3, "lblDatetimeUTC", "UTC:", 10, 150, 380, 18)
        Situar(New Label(), lblNumSatelites, GroupBox3, "lblNumSatelites", "Nº Sat:", 10, 170, 380, 18)
        Situar(New Label(), lblCalidadGPS, GroupBox3, "lblCalidadGPS", "QGPS:", 10, 190, 380, 18)
        Situar(New Label(), lblPosicionGPSLat, GroupBox3, "lblPosicionGPSLat", "Latitud:", 10, 210, 380, 18)
        Situar(New Label(), lblPosicionGPSLong, GroupBox3, "lblPosicionGPSLong", "Longitud:", 10, 230, 380, 18)

        'PWM de los leds
        Situar(New GroupBox(), GroupBox4, TabPage1, "GroupBox4", "PWM leds", 8, 274, 400, 80)
        Situar(New TrackBar() With {.Minimum = 0, .Maximum = 100, .TickFrequency = 10}, sldPWM, GroupBox4, "sldPWM", Nothing, 10, 20, 260, 45)
        Situar(New Label(), lblValorPWM, GroupBox4, "lblValorPWM", "PWM = 0%", 280, 28)
        Situar(New PictureBox(), pboxPWM, GroupBox4, "pboxPWM", Nothing, 360, 26, 24, 24)

        'Temperatura y fotocélula
        Situar(New GroupBox(), gboxTemperatura, TabPage1, "gboxTemperatura", "Temperatura", 416, 8, 190, 110)
        Situar(New Button(), btnTestTemperatura, gboxTemperatura, "btnTestTemperatura", "Test TEMPERATURA ON", 10, 20, 170, 28)
        Situar(New Syncfusion.Windows.Forms.Gauge.DigitalGauge(), gauTemperatura, gboxTemperatura, "gauTemperatura", Nothing, 10, 56, 120, 40)
        Situar(New PictureBox(), pboxTemperatura, gboxTemperatura, "pboxTemperatura", Nothing, 145, 64, 24, 24)
        Situar(New GroupBox(), gboxFotocelula, TabPage1, "gboxFotocelula", "Fotocélula", 612, 8, 190, 110)
        Situar(New Button(), btnTestFotocelulaON, gboxFotocelula, "btnTestFotocelulaON", "Test FOTOCÉLULA ON", 10, 20, 170, 28)
        Situar(New Syncfusion.Windows.Forms.Gauge.DigitalGauge(), gauLux, gboxFotocelula, "gauLux", Nothing, 10, 56, 120, 40)
        Situar(New PictureBox(), pboxFotocelula, gboxFotocelula, "pboxFotocelula", Nothing, 145, 64, 24, 24)

        'Bluetooth
        Situar(New GroupBox(), gboxBluetooth, TabPage1, "gboxBluetooth", "Bluetooth", 416, 124, 386, 150)
        Situar(New Button(), btnTestBluetooth, gboxBluetooth, "btnTestBluetooth", "Test Bluetooth", 10, 20, 110, 28)
        Situar(New Button(), btnBluePowerON_OFF, gboxBluetooth, "btnBluePowerON_OFF", "Power ON", 125, 20, 110, 28)
        Situar(New Button(), btnBlueModoVerboso_ONOFF, gboxBluetooth, "btnBlueModoVerboso_ONOFF", "Modo Verboso ON", 240, 20, 136, 28)
        Situar(New Button(), btnBlueModoSleep, gboxBluetooth, "btnBlueModoSleep", "Sleep", 10, 54, 110, 28)
        Situar(New Label(), Label4, gboxBluetooth, "Label4", "MAC", 125, 60)
        Situar(New TextBox(), txtMAC, gboxBluetooth, "txtMAC", Nothing, 165, 56, 150, 24)
        Situar(New PictureBox(), pboxBluetooth, gboxBluetooth, "pboxBluetooth", Nothing, 325, 56, 24, 24)
        Situar(New CheckBox(), chkBluePing, gboxBluetooth, "chkBluePing", "Ping", 10, 90)
        Situar(New CheckBox(), chkBlueCambiarNombre, gboxBluetooth, "chkBlueCambiarNombre", "Nombre", 10, 112)
        Situar(New CheckBox(), chkBlueConectado, gboxBluetooth, "chkBlueConectado", "Conectado", 125, 90)

        'Display
        Situar(New GroupBox(), GroupBox11, TabPage1, "GroupBox11", "Display", 416, 280, 386, 74)
        Situar(New Button(), btnTestDisplay, GroupBox11, "btnTestDisplay", "Test Display", 10, 24, 110, 28)
        Situar(New PictureBox(), pboxDisplay, GroupBox11, "pboxDisplay", Nothing, 126, 26, 24, 24)
        Situar(New Button(), btnRotarDisplay0, GroupBox11, "btnRotarDisplay0", "Rotar 0º", 160, 24, 100, 28)
        Situar(New Button(), btnRotarDisplay180, GroupBox11, "btnRotarDisplay180", "Rotar 180º", 266, 24, 110, 28)

        'Batería y memoria
        Situar(New GroupBox(), GroupBox6, TabPage2, "GroupBox6", "Batería", 8, 8, 400, 150)
        Situar(New NumericUpDown() With {.DecimalPlaces = 2, .Increment = 0.01D, .Maximum = 20}, nudAjusteBateria, GroupBox6, "nudAjusteBateria", Nothing, 10, 24, 80, 24)
        Situar(New Button(), btnTestAjustarBateria, GroupBox6, "btnTestAjustarBateria", "Ajustar tensión", 100, 20, 140, 28)
        Situar(New PictureBox(), pboxAjusteBateria, GroupBox6, "pboxAjusteBateria", Nothing, 250, 22, 24, 24)
        Situar(New Button(), btnBateriaModoVerbosoON_OFF, GroupBox6, "btnBateriaModoVerbosoON_OFF", "Test BATERÍA ON", 10, 60, 140, 28)
        Situar(New Syncfusion.Windows.Forms.Gauge.DigitalGauge(), gauBateria, GroupBox6, "gauBateria", Nothing, 160, 56, 120, 40)
        Situar(New PictureBox(), pboxTestBateria, GroupBox6, "pboxTestBateria", Nothing, 290, 64, 24, 24)
        Situar(New Label(), lblBateriaValorAC, GroupBox6, "lblBateriaValorAC", "valor ADC =", 10, 110, 300, 18)
        Situar(New GroupBox(), GroupBox5, TabPage2, "GroupBox5", "Memoria", 8, 164, 400, 64)
        Situar(New Button(), btnTestMemoria, GroupBox5, "btnTestMemoria", "Test Memoria", 10, 22, 140, 28)
        Situar(New PictureBox(), pboxTestMemoria, GroupBox5, "pboxTestMemoria", Nothing, 160, 24, 24, 24)

        'Corriente de leds y de panel solar
        Situar(New GroupBox(), gboxCorrienteLeds, TabPage2, "gboxCorrienteLeds", "Corriente leds", 416, 8, 386, 150)
        Situar(New NumericUpDown() With {.Maximum = 5000}, nudAjusteCorrienteLeds, gboxCorrienteLeds, "nudAjusteCorrienteLeds", Nothing, 10, 24, 80, 24)
        Situar(New Button(), btnTestAjusteCorrienteLeds, gboxCorrienteLeds, "btnTestAjusteCorrienteLeds", "Ajustar corriente", 100, 20, 140, 28)
        Situar(New PictureBox(), pboxAjusteLeds, gboxCorrienteLeds, "pboxAjusteLeds", Nothing, 250, 22, 24, 24)
        Situar(New Button(), btnTestCorriente_Leds, gboxCorrienteLeds, "btnTestCorriente_Leds", "Test LEDS ON", 10, 60, 140, 28)
        Situar(New Syncfusion.Windows.Forms.Gauge.DigitalGauge(), gauCorrienteLeds, gboxCorrienteLeds, "gauCorrienteLeds", Nothing, 160, 56, 120, 40)
        Situar(New PictureBox(), pboxTestLeds, gboxCorrienteLeds, "pboxTestLeds", Nothing, 290, 64, 24, 24)
        Situar(New GroupBox(), GroupBox2, TabPage2, "GroupBox2", "Corriente panel solar", 416, 164, 386, 150)
        Situar(New NumericUpDown() With {.Maximum = 5000}, nudAjusteCorrientePanel, GroupBox2, "nudAjusteCorrientePanel", Nothing, 10, 24, 80, 24)
        Situar(New Button(), btnTestAjusteCorrientePanel, GroupBox2, "btnTestAjusteCorrientePanel", "Ajustar corriente", 100, 20, 140, 28)
        Situar(New PictureBox(), pboxAjustePanel, GroupBox2, "pboxAjustePanel", Nothing, 250, 22, 24, 24)
        Situar(New Button(), btnTestCorrientePanel_ON_OFF, GroupBox2, "btnTestCorrientePanel_ON_OFF", "Test PANEL ON", 10, 60, 140, 28)
        Situar(New Syncfusion.Windows.Forms.Gauge.DigitalGauge(), gauCorrientePanel, GroupBox2, "gauCorrientePanel", Nothing, 160, 56, 120, 40)
        Situar(New PictureBox(), pboxTestPanel, GroupBox2, "pboxTestPanel", Nothing, 290, 64, 24, 24)
        Situar(New Label(), lblPanelValorADC, GroupBox2, "lblPanelValorADC", "valor ADC =", 10, 110, 300, 18)

        'DIPs
        Situar(New GroupBox(), GroupBox8, tabVarios, "GroupBox8", "DIPs", 8, 8, 300, 140)
        Situar(New Button(), btnTestDips, GroupBox8, "btnTestDips", "Test DIPS ON", 10, 20, 130, 28)
        Situar(New PictureBox(), pboxDips, GroupBox8, "pboxDips", Nothing, 150, 22, 24, 24)
        Situar(New Syncfusion.Windows.Forms.Tools.ToggleButton(), tgbDip1, GroupBox8, "tgbDip1", "DIP 1", 10, 60, 60, 28)
        Situar(New Syncfusion.Windows.Forms.Tools.ToggleButton(), tgbDip2, GroupBox8, "tgbDip2", "DIP 2", 80, 60, 60, 28)
        Situar(New Syncfusion.Windows.Forms.Tools.ToggleButton(), tgbDip3, GroupBox8, "tgbDip3", "DIP 3", 150, 60, 60, 28)
        Situar(New Syncfusion.Windows.Forms.Tools.ToggleButton(), tgbDip4, GroupBox8, "tgbDip4", "DIP 4", 220, 60, 60, 28)
        Situar(New PictureBox(), pboxDip1, GroupBox8, "pboxDip1", Nothing, 28, 96, 24, 24)
        Situar(New PictureBox(), pboxDip2, GroupBox8, "pboxDip2", Nothing, 98, 96, 24, 24)
        Situar(New PictureBox(), pboxDip3, GroupBox8, "pboxDip3", Nothing, 168, 96, 24, 24)
        Situar(New PictureBox(), pboxDip4, GroupBox8, "pboxDip4", Nothing, 238, 96, 24, 24)

        'RTC
        Situar(New GroupBox(), GroupBox10, tabVarios, "GroupBox10", "RTC", 8, 154, 300, 64)
        Situar(New Button(), btnTestRTClecturaFecha, GroupBox10, "btnTestRTClecturaFecha", "Leer fecha RTC", 10, 22, 120, 28)
        Situar(New TextBox(), txtTestRTCDatetime, GroupBox10, "txtTestRTCDatetime", Nothing, 140, 24, 150, 24)

        'Mando IR
        Situar(New GroupBox(), gboxTestIR, tabVarios, "gboxTestIR", "Mando IR", 316, 8, 250, 400)
        Situar(New Button(), btnTestIRON_OFF, gboxTestIR, "btnTestIRON_OFF", "Test IR ON", 10, 20, 120, 28)
        Situar(New PictureBox(), pboxIR, gboxTestIR, "pboxIR", Nothing, 140, 22, 24, 24)
        Situar(New Panel() With {.BorderStyle = BorderStyle.FixedSingle}, pnlMando, gboxTestIR, "pnlMando", Nothing, 10, 56, 222, 330)
        Tecla(pboxTecla_POWER, "POWER", 10, 10) : Tecla(pboxTecla_INFO, "INFO", 150, 10)
        Tecla(pboxTecla_UP, "UP", 80, 50)
        Tecla(pboxTecla_IZQ, "IZQ", 10, 90) : Tecla(pboxTecla_OK, "OK", 80, 90) : Tecla(pboxTecla_DER, "DER", 150, 90)
        Tecla(pboxTecla_DOWN, "DOWN", 80, 130)
        Tecla(pboxTecla_1, "1", 10, 175) : Tecla(pboxTecla_2, "2", 80, 175) : Tecla(pboxTecla_3, "3", 150, 175)
        Tecla(pboxTecla_4, "4", 10, 210) : Tecla(pboxTecla_5, "5", 80, 210) : Tecla(pboxTecla_6, "6", 150, 210)
        Tecla(pboxTecla_7, "7", 10, 245) : Tecla(pboxTecla_8, "8", 80, 245) : Tecla(pboxTecla_9, "9", 150, 245)
        Tecla(pboxTecla_A, "A", 10, 280) : Tecla(pboxTecla_0, "0", 80, 280) : Tecla(pboxTecla_B, "B", 150, 280)

        'GSM, 4G y 4G-LP
        Situar(New Label(), Label14, tabTestGSM, "Label14", "PIN", 10, 14)
        Situar(New NumericUpDown() With {.Maximum = 9999}, nudPin, tabTestGSM, "nudPin", Nothing, 50, 10, 70, 24)
        Situar(New Button(), btnTestGSM_ON, tabTestGSM, "btnTestGSM_ON", "GSM ON", 10, 45, 110, 28)
        Situar(New Button(), btnTestGSM_OFF, tabTestGSM, "btnTestGSM_OFF", "GSM OFF", 125, 45, 110, 28)
        Situar(New Button(), btnTest4G_ON, tabTestGSM, "btnTest4G_ON", "4G ON", 10, 80, 110, 28)
        Situar(New Button(), btnTest4G_OFF, tabTestGSM, "btnTest4G_OFF", "4G OFF", 125, 80, 110, 28)
        Situar(New Button(), btnTest4G_LP_ON, tabTestGSM, "btnTest4G_LP_ON", "4G-LP ON", 10, 115, 110, 28)
        Situar(New Button(), btnTest4G_LP_OFF, tabTestGSM, "btnTest4G_LP_OFF", "4G-LP OFF", 125, 115, 110, 28)
        Situar(New NumericUpDown() With {.Maximum = 999999999}, nudTest4G_LP_TelfSMS, tabTestGSM, "nudTest4G_LP_TelfSMS", Nothing, 10, 153, 110, 24)
        Situar(New Button(), btnTest4G_LP_EnviarSMS, tabTestGSM, "btnTest4G_LP_EnviarSMS", "Enviar SMS", 125, 150, 110, 28)
        Situar(New CheckBox(), chkGSM_Tension4v, tabTestGSM, "chkGSM_Tension4v", "Tensión 4v", 260, 48)
        Situar(New CheckBox(), chkGSM_SMSEnviado, tabTestGSM, "chkGSM_SMSEnviado", "SMS enviado", 260, 72)
        Situar(New CheckBox(), chkGSM_lamadaRecibida, tabTestGSM, "chkGSM_lamadaRecibida", "Llamada recibida", 260, 96)
        Situar(New Label(), lblGSM_Cobertura, tabTestGSM, "lblGSM_Cobertura", "Cobertura:", 260, 122, 300, 18)

        'Iridium
        Situar(New Button(), btnTestIridium_ON, tabTestGSM, "btnTestIridium_ON", "Iridium ON", 10, 210, 110, 28)
        Situar(New Button(), btnTestIridium_OFF, tabTestGSM, "btnTestIridium_OFF", "Iridium OFF", 125, 210, 110, 28)
        Situar(New CheckBox(), chkIridium_Tension5v, tabTestGSM, "chkIridium_Tension5v", "Tensión 5v", 260, 214)
        Situar(New Label(), Label19, tabTestGSM, "Label19", "IMEI", 10, 252)
        Situar(New TextBox(), txtImeiIridium, tabTestGSM, "txtImeiIridium", Nothing, 50, 248, 185, 24)
        Situar(New Syncfusion.Windows.Forms.Tools.ToggleButton(), tgbEntrada1, tabTestGSM, "tgbEntrada1", "Entrada 1", 10, 285, 85, 28)
        Situar(New Syncfusion.Windows.Forms.Tools.ToggleButton(), tgbEntrada2, tabTestGSM, "tgbEntrada2", "Entrada 2", 100, 285, 85, 28)
        Situar(New Syncfusion.Windows.Forms.Tools.ToggleButton(), tgbEntrada3, tabTestGSM, "tgbEntrada3", "Entrada 3", 190, 285, 85, 28)

        'Versión de HW, serialización y configuración
        Situar(New NumericUpDown() With {.Maximum = 255}, nudVersionHardware, tabGrabarSN, "nudVersionHardware", Nothing, 10, 12, 60, 24)
        Situar(New NumericUpDown() With {.Maximum = 255}, nudSubversionHW, tabGrabarSN, "nudSubversionHW", Nothing, 75, 12, 60, 24)
        Situar(New Button(), btnGrabarBaliza, tabGrabarSN, "btnGrabarBaliza", "Escribir HW", 145, 8, 110, 30)
        Situar(New Button(), btnLeerBaliza, tabGrabarSN, "btnLeerBaliza", "Leer HW", 260, 8, 110, 30)
        Situar(New Panel(), pnlEscribirConfiguracion, tabGrabarSN, "pnlEscribirConfiguracion", Nothing, 380, 8, 420, 30)
        Situar(New Label(), lblNumSerie, pnlEscribirConfiguracion, "lblNumSerie", "Nº serie", 0, 4)
        Situar(New NumericUpDown() With {.Maximum = 16777215}, nudNumSerie, pnlEscribirConfiguracion, "nudNumSerie", Nothing, 60, 0, 100, 24)
        Situar(New Label(), lblSemanaFabricacion, pnlEscribirConfiguracion, "lblSemanaFabricacion", "Semana", 170, 4)
        Situar(New NumericUpDown() With {.Maximum = 53}, nudSemanaFabricacion, pnlEscribirConfiguracion, "nudSemanaFabricacion", Nothing, 222, 0, 50, 24)
        Situar(New Label(), lblAnoFabricacion, pnlEscribirConfiguracion, "lblAnoFabricacion", "Año", 285, 4)
        Situar(New NumericUpDown() With {.Maximum = 99}, nudAnoFabricacion, pnlEscribirConfiguracion, "nudAnoFabricacion", Nothing, 320, 0, 50, 24)
        Situar(New CheckBox(), chkConfBasica, tabGrabarSN, "chkConfBasica", "Básica", 10, 48)
        Situar(New CheckBox(), chkConfPro, tabGrabarSN, "chkConfPro", "Pro", 100, 48)
        Situar(New CheckBox(), chkConfRitmos, tabGrabarSN, "chkConfRitmos", "Ritmos", 170, 48)
        Situar(New CheckBox(), chkRotarOled, tabGrabarSN, "chkRotarOled", "Rotar OLED", 260, 48)
        Situar(New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False}, txtTramasConfiguracion, tabGrabarSN, "txtTramasConfiguracion", Nothing, 10, 74, 790, 450)
        Situar(New Button(), btnEscribirConfigBasica, tabGrabarSN, "btnEscribirConfigBasica", "ESCRIBIR CONFIGURACIÓN", 10, 534, 300, 34)
        Situar(New Button(), btnStop, tabGrabarSN, "btnStop", "STOP", 320, 534, 100, 34)
        chkConfBasica.Checked = True

        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Asigna el control nuevo a su campo (y así a sus manejadores), le da nombre, texto y posición
    ''' y lo añade a su contenedor. Sin ancho se ajusta a su texto; las marcas de test muestran su
    ''' imagen de fondo entera.
    ''' </summary>
    Private Sub Situar(Of T As Control)(nuevo As T, ByRef campo As T, padre As Control, nombre As String, texto As String, x As Integer, y As Integer, Optional ancho As Integer = 0, Optional alto As Integer = 0)
        campo = nuevo
        nuevo.Name = nombre
        If texto IsNot Nothing Then nuevo.Text = texto
        nuevo.Location = New Point(x, y)
        If ancho > 0 Then nuevo.Size = New Size(ancho, alto) Else nuevo.AutoSize = True
        If TypeOf nuevo Is PictureBox Then nuevo.BackgroundImageLayout = ImageLayout.Stretch
        padre.Controls.Add(nuevo)
    End Sub

    ''' <summary>
    ''' Una tecla del mando en pnlMando, con su nombre dibujado.
    ''' </summary>
    Private Sub Tecla(ByRef campo As PictureBox, texto As String, x As Integer, y As Integer)
        Dim imagen As New Bitmap(56, 28)
        Using g As Graphics = Graphics.FromImage(imagen)
            g.Clear(Color.SteelBlue)
            TextRenderer.DrawText(g, texto, SystemFonts.DefaultFont, New Rectangle(0, 0, 56, 28), Color.White)
        End Using
        Situar(New PictureBox() With {.Image = imagen}, campo, pnlMando, "pboxTecla_" & texto, Nothing, x, y, 56, 28)
    End Sub
End Class
