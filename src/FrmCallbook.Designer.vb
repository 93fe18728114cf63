Partial Public Class FrmCallbook
    Inherits Form

    Private WithEvents txtCari As New TextBox()
    Private WithEvents tmrDebounce As New Timer()
    Private lblStatus As New Label()
    Private WithEvents btnSyncServer As New Button()
    Private lblSyncStatus As New Label()
    Private lblNamaHasil, lblProvinsiHasil, lblGridHasil, lblTingkatHasil As New Label()
    Private lblStatusIzinHasil, lblMasaBerlakuHasil, lblSumberHasil As New Label()
End Class
