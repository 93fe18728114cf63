' Shows a callsign lookup dialog that searches as the user types and can refresh the local
' callbook from a server. Each text change clears the shown results and, once the trimmed text has
' at least four characters, restarts a 500 ms timer. Because of this, CallbookService.CariCallsign
' runs only after typing pauses. Results fill a column of value labels or are cleared with a "not
' found" status. The sync button calls CallbookService.SinkronCallbookDariServer on the UI thread,
' disabling itself until it returns. Both group boxes get an extra border drawn by
' GambarBorderTegas on every paint.
Partial Public Class FrmCallbook

    ''' <summary>
    ''' The dark blue is used for captions, value text, drawn borders and the sync button. The two
    ''' light shades are the group and form backgrounds.
    ''' </summary>
    Private ReadOnly WarnaBiruTua As Color = Color.FromArgb(10, 40, 90)
    Private ReadOnly WarnaBiruMuda As Color = Color.FromArgb(214, 234, 250)
    Private ReadOnly WarnaBiruMudaForm As Color = Color.FromArgb(234, 244, 253)

    Public Sub New()
        Me.Text = "Callbook"
        Me.Width = 480
        Me.Height = 530
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = WarnaBiruMudaForm

        tmrDebounce.Interval = 500 ' pencarian dijalankan 500ms setelah user berhenti mengetik
        SusunTampilan()
    End Sub

    Private Sub SusunTampilan()
        Dim grpCari As New GroupBox()
        grpCari.Text = "  Cari Callsign"
        grpCari.Location = New Point(15, 15)
        grpCari.Size = New Size(430, 90)
        grpCari.BackColor = WarnaBiruMuda
        grpCari.ForeColor = WarnaBiruTua
        grpCari.Font = New Font(Me.Font, FontStyle.Bold)
        AddHandler grpCari.Paint, AddressOf GambarBorderTegas
        Me.Controls.Add(grpCari)

        Dim lblInput As New Label() : lblInput.Text = "Ketik callsign (otomatis dicari):" : lblInput.Location = New Point(10, 25) : lblInput.AutoSize = True : grpCari.Controls.Add(lblInput)
        ' Upper casing means the search always receives an uppercase callsign whatever the user
        ' types.
        txtCari.Location = New Point(10, 45) : txtCari.Width = 200 : txtCari.CharacterCasing = CharacterCasing.Upper
        txtCari.Font = New Font(Me.Font.FontFamily, 12)
        grpCari.Controls.Add(txtCari)

        lblStatus.Location = New Point(220, 50) : lblStatus.AutoSize = True : lblStatus.ForeColor = Color.DarkGreen
        grpCari.Controls.Add(lblStatus)

        Dim grpHasil As New GroupBox()
        grpHasil.Text = "  Hasil"
        grpHasil.Location = New Point(15, 115)
        grpHasil.Size = New Size(430, 250)
        grpHasil.BackColor = WarnaBiruMuda
        grpHasil.ForeColor = WarnaBiruTua
        grpHasil.Font = New Font(Me.Font, FontStyle.Bold)
        AddHandler grpHasil.Paint, AddressOf GambarBorderTegas
        Me.Controls.Add(grpHasil)

        ' Rows are 30 pixels apart starting at 25, so the seventh row sits at 205, inside the
        ' 250-high group.
        Dim y As Integer = 25
        TambahBarisHasil(grpHasil, "Nama", lblNamaHasil, y) : y += 30
        TambahBarisHasil(grpHasil, "Provinsi", lblProvinsiHasil, y) : y += 30
        TambahBarisHasil(grpHasil, "Grid Locator", lblGridHasil, y) : y += 30
        TambahBarisHasil(grpHasil, "Tingkat", lblTingkatHasil, y) : y += 30
        TambahBarisHasil(grpHasil, "Status Izin", lblStatusIzinHasil, y) : y += 30
        TambahBarisHasil(grpHasil, "Berlaku s/d", lblMasaBerlakuHasil, y) : y += 30
        TambahBarisHasil(grpHasil, "Sumber Data", lblSumberHasil, y)

        btnSyncServer.Text = "Update Data dari Server"
        btnSyncServer.Location = New Point(15, 375)
        btnSyncServer.Size = New Size(200, 32)
        btnSyncServer.BackColor = WarnaBiruTua
        btnSyncServer.ForeColor = Color.White
        btnSyncServer.FlatStyle = FlatStyle.Flat
        Me.Controls.Add(btnSyncServer)

        lblSyncStatus.Location = New Point(225, 382)
        ' A zero height with a 220 width makes the auto-sized label wrap long sync messages
        ' instead of running off the form.
        lblSyncStatus.AutoSize = True : lblSyncStatus.MaximumSize = New Size(220, 0)
        Me.Controls.Add(lblSyncStatus)

        Dim btnClose As New Button()
        btnClose.Text = "Tutup" : btnClose.Location = New Point(360, 445) : btnClose.Size = New Size(85, 30)
        ' Closes without setting a DialogResult.
        AddHandler btnClose.Click, Sub() Me.Close()
        Me.Controls.Add(btnClose)

        txtCari.Focus()
    End Sub

    Private Sub TambahBarisHasil(parent As Control, label As String, lblIsi As Label, y As Integer)
        ' Captions take a fixed 100-pixel column, and values start at x 120 so they line up across
        ' rows.
        Dim lblT As New Label() : lblT.Text = label & " :" : lblT.Location = New Point(10, y) : lblT.Width = 100 : lblT.Font = New Font(Me.Font, FontStyle.Regular) : parent.Controls.Add(lblT)
        lblIsi.Location = New Point(120, y) : lblIsi.AutoSize = True
        lblIsi.Font = New Font(Me.Font, FontStyle.Bold)
        lblIsi.ForeColor = WarnaBiruTua
        ' Long values wrap at 290 pixels instead of widening past the group box.
        lblIsi.MaximumSize = New Size(290, 0)
        parent.Controls.Add(lblIsi)
    End Sub

    ''' <summary>
    ''' Draws a firmer outline over the group box: both sides, the bottom, and a top line at y 8
    ''' that is broken where the caption sits. The gap runs from x 8 to 8 plus the measured caption
    ''' width plus 8. For example, a 60-pixel caption leaves the line open from 8 to 76.
    ''' </summary>
    Private Sub GambarBorderTegas(sender As Object, e As PaintEventArgs)
        Const RADIUS As Integer = 8
        Const BORDER_WIDTH As Single = 1.2F
        Dim ctrl As Control = CType(sender, Control)

        ' Gunakan TextRenderer dari System.Windows.Forms
        Dim panjangTeks As Integer = System.Windows.Forms.TextRenderer.MeasureText(ctrl.Text, ctrl.Font).Width + 8
        Dim atasY As Integer = RADIUS

        Dim xKiriMulai As Integer = RADIUS
        Dim xKananSelesai As Integer = xKiriMulai + panjangTeks

        Using pen As New Pen(WarnaBiruTua, BORDER_WIDTH)
            ' The side lines stop at y 8 so they meet the top line segments.
            e.Graphics.DrawLine(pen, 1, ctrl.Height - 2, 1, RADIUS)
            e.Graphics.DrawLine(pen, ctrl.Width - 2, RADIUS, ctrl.Width - 2, ctrl.Height - 2)
            e.Graphics.DrawLine(pen, 1, ctrl.Height - 2, ctrl.Width - 2, ctrl.Height - 2)
            e.Graphics.DrawLine(pen, 1, atasY, xKiriMulai, atasY)
            e.Graphics.DrawLine(pen, xKananSelesai, atasY, ctrl.Width - 2, atasY)
        End Using
    End Sub

    ''' <summary>
    ''' Every edit stops any pending search and clears the old result first. "YB1" only clears,
    ''' while "YB1A" also starts the countdown.
    ''' </summary>
    Private Sub txtCari_TextChanged(sender As Object, e As EventArgs) Handles txtCari.TextChanged
        tmrDebounce.Stop()
        BersihkanHasil()
        If txtCari.Text.Trim().Length >= 4 Then tmrDebounce.Start()
    End Sub

    Private Sub tmrDebounce_Tick(sender As Object, e As EventArgs) Handles tmrDebounce.Tick
        ' The timer is stopped before searching so it fires once per pause instead of repeating
        ' every 500 ms.
        tmrDebounce.Stop()
        CariSekarang()
    End Sub

    Private Sub BersihkanHasil()
        lblNamaHasil.Text = "" : lblProvinsiHasil.Text = "" : lblGridHasil.Text = ""
        lblTingkatHasil.Text = "" : lblStatusIzinHasil.Text = "" : lblMasaBerlakuHasil.Text = ""
        lblSumberHasil.Text = "" : lblStatus.Text = ""
    End Sub

    Private Sub CariSekarang()
        Dim cari As String = txtCari.Text.Trim()
        ' Guards against an empty or whitespace-only search.
        If String.IsNullOrEmpty(cari) Then Return

        lblStatus.ForeColor = Color.DarkBlue
        lblStatus.Text = "Mencari..."
        ' Refresh paints "Mencari..." immediately, since the lookup blocks the UI thread and
        ' nothing would repaint until it returns.
        lblStatus.Refresh()

        Dim hasil As CallbookResult = CallbookService.CariCallsign(cari)
        If hasil.Ditemukan Then
            lblNamaHasil.Text = hasil.Nama
            lblProvinsiHasil.Text = hasil.Provinsi
            ' Only a blank grid gets a placeholder; other fields are shown as returned.
            lblGridHasil.Text = If(String.IsNullOrWhiteSpace(hasil.Grid), "(tidak tersedia)", hasil.Grid)
            lblTingkatHasil.Text = hasil.Tingkat
            lblStatusIzinHasil.Text = hasil.StatusIzin
            lblMasaBerlakuHasil.Text = hasil.MasaBerlaku
            lblSumberHasil.Text = hasil.Sumber
            lblStatus.ForeColor = Color.DarkGreen
            lblStatus.Text = "Ditemukan"
        Else
            ' Clearing also wipes lblStatus, which is then set to the not-found message.
            BersihkanHasil()
            lblStatus.ForeColor = Color.DarkRed
            lblStatus.Text = "Tidak ditemukan"
        End If
    End Sub

    Private Sub btnSyncServer_Click(sender As Object, e As EventArgs) Handles btnSyncServer.Click
        ' Disabling the button prevents a second click from starting another sync while this one
        ' blocks the UI thread.
        btnSyncServer.Enabled = False
        lblSyncStatus.ForeColor = Color.DarkBlue
        lblSyncStatus.Text = "Mengunduh & sinkronisasi... (bisa beberapa detik)"
        lblSyncStatus.Refresh()
        Me.Cursor = Cursors.WaitCursor

        Try
            ' The returned count goes into the success message. Any exception is caught and its
            ' message shown in red instead.
            Dim jum As Integer = CallbookService.SinkronCallbookDariServer()
            lblSyncStatus.ForeColor = Color.DarkGreen
            lblSyncStatus.Text = "Berhasil! " & jum & " callsign tersinkron ke database lokal."
        Catch ex As Exception
            lblSyncStatus.ForeColor = Color.DarkRed
            lblSyncStatus.Text = "Gagal sync: " & ex.Message
        Finally
            ' Runs on both success and failure, so the cursor and button are always restored.
            Me.Cursor = Cursors.Default
            btnSyncServer.Enabled = True
        End Try
    End Sub

End Class
