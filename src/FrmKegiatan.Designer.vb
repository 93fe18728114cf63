Partial Class FrmKegiatan
    Inherits System.Windows.Forms.Form

    Private ReadOnly WarnaBiruTua As Color = Color.FromArgb(10, 40, 90)
    Private ReadOnly WarnaBiruSedang As Color = Color.FromArgb(41, 98, 158)
    Private ReadOnly WarnaBiruMudaForm As Color = Color.FromArgb(234, 244, 253)

    Private WithEvents btnPilihGunakan As New Button()

    Private WithEvents dgvKegiatan As New DataGridView()
    Private lblJumlah As New Label()

    Private txtNamaKegiatan As New TextBox()
    Private txtCallsignStasiun As New TextBox()
    Private txtCallsignOperator As New TextBox()
    Private txtGrid As New TextBox()

    Private WithEvents btnUbah As New Button()
    Private WithEvents btnHapus As New Button()
    Private WithEvents btnBatal As New Button()
    Private WithEvents btnTambah As New Button()
End Class
