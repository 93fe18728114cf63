Partial Public Class FrmCabrilloInfo
    Inherits Form

    Private txtNamaKontes As New TextBox()
    Private cboKategoriOperator As New ComboBox()
    Private cboKategoriBand As New ComboBox()
    Private cboKategoriPower As New ComboBox()
    Private cboKategoriMode As New ComboBox()
    Private txtNamaOperator As New TextBox()
    Private txtKlub As New TextBox()
    Private txtAlamat As New TextBox()
    Private txtKota As New TextBox()
    Private txtProvinsi As New TextBox()
    Private WithEvents btnOk As New Button()
    Private WithEvents btnBatal As New Button()
End Class
