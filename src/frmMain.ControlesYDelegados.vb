' Declares the form's buttons, check boxes, numeric field, labels, picture box, link label, panel
' and save-file dialog as WithEvents fields, plus two delegate types that other parts of the form
' can use to pass methods with these signatures.
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets other parts of this partial class bind handlers to these controls with
    ''' Handles clauses.
    ''' </summary>
    Friend WithEvents btnTestAis_ON As System.Windows.Forms.Button
    Friend WithEvents btnTestAIS_OFF As System.Windows.Forms.Button
    Friend WithEvents chkTestAIS_Powercom As System.Windows.Forms.CheckBox
    Friend WithEvents chkTestAIS_Serial As System.Windows.Forms.CheckBox
    Friend WithEvents btnTest4G_LP_EnviarSMS As System.Windows.Forms.Button
    Friend WithEvents nudTest4G_LP_TelfSMS As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents pboxRTC As System.Windows.Forms.PictureBox
    Friend WithEvents lnkGuardarInforme As System.Windows.Forms.LinkLabel
    Friend WithEvents sfdInforme As System.Windows.Forms.SaveFileDialog
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents btnRotarDisplay0 As System.Windows.Forms.Button
    Friend WithEvents btnRotarDisplay180 As System.Windows.Forms.Button

    ''' <summary>
    ''' Fits any Sub taking received bytes and a string.
    ''' </summary>
    Public Delegate Sub Delegado_AnalizarTestEncurso(recibido As Byte(), rxstr As String)
    ''' <summary>
    ''' Fits a Sub taking a RichTextBox, the text and its colour.
    ''' </summary>
    Public Delegate Sub Delegado_AppendTextoenColor(control As System.Windows.Forms.RichTextBox, texto As String, color As System.Drawing.Color)
End Class
