Namespace VideoDownloader
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form, bileşen listesini temizlemek için dispose işlemini geçersiz kılar.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtUrl As TextBox
    Friend WithEvents btnIndir As Button
    Friend WithEvents lblDurum As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents rbMp3 As RadioButton
    Friend WithEvents rbMp4 As RadioButton
    Friend WithEvents cmbKalite As ComboBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents prgIndirme As ProgressBar
    Friend WithEvents lblVideoAdi As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents pbResim As PictureBox
    Friend WithEvents btnDosyaAc As Button
    Friend WithEvents lblSure As Label
    Friend WithEvents lblYazar As Label
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents chkKoyuMod As CheckBox
    Friend WithEvents chkAltyazi As CheckBox
    Friend WithEvents lblBoyut As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents chkOtoKayit As CheckBox
    Friend WithEvents chkOtoKapat As CheckBox
    Friend WithEvents Label3 As Label
    Friend WithEvents chkAltyaziGom As CheckBox
    Friend WithEvents GroupBox6 As GroupBox
    Friend WithEvents Label4 As Label
    Friend WithEvents prgAltyazi As ProgressBar
    Friend WithEvents lblAltyaziDurum As Label
    Friend WithEvents GroupBox7 As GroupBox
    Friend WithEvents GroupBox8 As GroupBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents numYaziBoyutu As NumericUpDown
    Friend WithEvents chkSiyahArkaPlan As CheckBox
    Friend WithEvents btnYaziRengi As Button
    Friend WithEvents ColorDialog1 As ColorDialog
    Friend WithEvents mskBitis As MaskedTextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents mskBasla As MaskedTextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents chkKes As CheckBox
    Friend WithEvents GroupBox9 As GroupBox
    Friend WithEvents numKenarlik As NumericUpDown
    Friend WithEvents Label10 As Label
    Friend WithEvents numSaydamlik As NumericUpDown
    Friend WithEvents Label9 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents GroupBox10 As GroupBox
    Friend WithEvents numSesSeviyesi As NumericUpDown
    Friend WithEvents Label12 As Label
    Friend WithEvents chkSessiz As CheckBox
    Friend WithEvents tmrPano As Timer
    Friend WithEvents btnTemizle As Button
    Friend WithEvents btnGecmis As Button
    Friend WithEvents btnYerelSec As Button
    Friend WithEvents btnYerelSrtSec As Button
    Friend WithEvents GroupBox11 As GroupBox
End Class
End Namespace
