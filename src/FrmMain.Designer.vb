Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'controls utama (bisa get/set/tambahkan..
    Private txtFreq As New TextBox()
    Private WithEvents cboBand As New ComboBox()
    Private WithEvents cboMode As New ComboBox()
    Private cboPropMode As New ComboBox()
    Private lblJamUtc As New Label()
    Private WithEvents tmrJamUtc As New Timer()
    Private lblKegiatanNama As New Label()
    Private lblCallsignInfo As New Label()
    Private WithEvents btnGantiKegiatan As New Button()
    Private WithEvents btnEksporAdif As New Button()
    Private WithEvents btnEksporCabrillo As New Button()
    Private WithEvents btnBukaCallbook As New Button()

    Private WithEvents tmrBlink As New Timer()
    Private WithEvents tmrCekOnline As New Timer()
    Private lblDotOnline As New Label()
    Private lblTeksOnline As New Label()
    Private WithEvents chkPaksaOffline As New CheckBox()

    Private WithEvents txtCallsignLawan As New TextBox()
    Private WithEvents tmrDebounceCallsign As New Timer()

    Private txtRstTx As New TextBox()
    Private txtRstRx As New TextBox()
    Private txtGridLawan As New TextBox()
    Private txtNamaLawan As New TextBox()
    Private txtProvinsiLawan As New TextBox()
    Private txtCatatan As New TextBox()
    Private lblSerialTx As New Label()
    Private txtSerialRcvd As New TextBox()
    Private WithEvents btnSimpanQso As New Button()

    Private lblStatusCallbook As New Label()
    Private lblDupeWarning As New Label()

    Private dgvLog As New DataGridView()
End Class
