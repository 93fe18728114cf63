' Implements the main logging window: it builds every control in code, asks for an activity before
' logging, and then turns each entry in the input row into a saved contact. The fields filled by
' PilihKegiatan hold the active activity, and kegiatanId = -1 means none is chosen yet. Typing a
' callsign starts a live duplicate check and a delayed callbook lookup. Saving validates the
' input, asks again on a duplicate, writes the contact and reloads the grid and next serial. Four
' timers keep the UTC clock, the online dot and the lookup delay running.
Imports System.IO

Public Class FrmMain

    Private ReadOnly WarnaBiruTua As Color = Color.FromArgb(10, 40, 90) 'biru tua (untuk header)
    Private ReadOnly WarnaBiruSedang As Color = Color.FromArgb(41, 98, 158) 'biru gelap

    ''' <summary>
    ''' The pale group background and the very pale form background are kept apart so the three
    ''' group boxes stand out from the form behind them.
    ''' </summary>
    Private ReadOnly WarnaBiruMuda As Color = Color.FromArgb(214, 234, 250) 'biru muda (untuk latar grup)
    Private ReadOnly WarnaBiruMudaForm As Color = Color.FromArgb(234, 244, 253) 'biru muda sangat pucat (latar belakang seluruh form).

    'state
    Private kegiatanId As Integer = -1
    ''' <summary>
    ''' These fields, together with kegiatanId above, are set in one step by PilihKegiatan from the
    ''' chosen activity. They are what the export handlers pass on, and kegiatanId keeps its -1
    ''' sentinel until the first confirmed choice.
    ''' </summary>
    Private kegiatanNama As String = ""
    Private callsignStasiun As String = ""
    Private callsignOperator As String = ""
    Private gridStasiun As String = ""
    ''' <summary>
    ''' CariCallsignSekarang compares this value with the grid box on a failed lookup so it can tell
    ''' a filled-in grid from a typed one. It is emptied after every save so the next contact starts
    ''' fresh.
    ''' </summary>
    Private gridDariCallbook As String = "" 'grid lawan yang terakhir diisi oleh pencarian callbook

    ''' <summary>
    ''' Starts True but CekKoneksiOnline overwrites it in Load before the blink timer starts, so the
    ''' dot never blinks on this initial guess alone.
    ''' </summary>
    Private statusOnlineSaatIni As Boolean = True


    ''' <summary>
    ''' The database is initialised before the layout is built, so later handlers can query it. The
    ''' timer intervals are set here, but no timer runs until Load starts them.
    ''' </summary>
    Public Sub New()
        Me.Text = "Logger QSO"
        Me.Width = 950
        Me.Height = 700
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = WarnaBiruMudaForm
        Me.Font = New Font("Segoe UI", 9.75F, FontStyle.Regular)
        ' The icon is optional: if the file is not next to the executable, the form keeps its
        ' default icon and no error is raised.
        Dim pathIcon As String = IO.Path.Combine(Application.StartupPath, "qso2 (2).ico") 'pastikan untuk mengubah name icon jika ada perbedaan atau mengganti nma file
        If IO.File.Exists(pathIcon) Then
            Me.Icon = New Icon(pathIcon)
        End If

        Database.InitializeDatabase()
        SusunTampilan()

        ' Every keystroke in the callsign box restarts this timer, so the lookup runs 700 ms after
        ' the last key rather than once per character.
        tmrDebounceCallsign.Interval = 700
        tmrBlink.Interval = 500 'berkedip , redup, berkedip dan seterusnya (Half-Second Blink).
        tmrCekOnline.Interval = 5000 'cek koneksi internet secara berkala
        tmrJamUtc.Interval = 1000 'menampilkan jam (UTC) saat ini
    End Sub

    ''' <summary>
    ''' Order matters here: the connection check runs before the blink timer so the first tick sees
    ''' a real status. The clock label is filled at once instead of showing 00:00:00 for a second.
    ''' The activity dialog comes last because cancelling it with no activity closes the form.
    ''' </summary>
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'tombol enter untuk simpan QSO
        Me.AcceptButton = btnSimpanQso
        CekKoneksiOnline()
        tmrBlink.Start()
        tmrCekOnline.Start()
        lblJamUtc.Text = DateTime.UtcNow.ToString("HH:mm:ss")
        tmrJamUtc.Start()
        PilihKegiatan()
    End Sub
    ''' <summary>
    ''' Lays out three fixed-size group boxes and the log grid with absolute coordinates. Each group
    ''' box font is bold, and child controls inherit it unless they set their own font, which is why
    ''' some labels below reset it to Regular.
    ''' </summary>
    Private Sub SusunTampilan()
        'grup pengaturan
        Dim grpAtas As New GroupBox()
        grpAtas.Text = "  Pengaturan"
        grpAtas.Location = New Point(15, 15)
        grpAtas.Size = New Size(320, 130)
        grpAtas.Padding = New Padding(6)
        grpAtas.BackColor = WarnaBiruMuda
        grpAtas.ForeColor = WarnaBiruTua
        grpAtas.Font = New Font(Me.Font, FontStyle.Bold)
        ' The group box's own frame is kept, and GambarBorderTegas draws a thicker frame over it
        ' in the dark header colour.
        AddHandler grpAtas.Paint, AddressOf GambarBorderTegas
        Me.Controls.Add(grpAtas)

        grpAtas.Controls.Add(New Label() With {.Text = "Freq (MHz)", .Location = New Point(10, 25), .AutoSize = True})
        txtFreq.Location = New Point(10, 45)
        txtFreq.Width = 90
        grpAtas.Controls.Add(txtFreq)

        grpAtas.Controls.Add(New Label() With {.Text = "Band", .Location = New Point(110, 25), .AutoSize = True})
        cboBand.Location = New Point(110, 45)
        cboBand.Width = 90
        ' These strings are passed unchanged to the duplicate check and to the saved record, so
        ' renaming one would stop new contacts from matching older ones logged under the old name.
        cboBand.Items.AddRange(New Object() {"160m", "80m", "40m", "20m", "15m", "10m", "6m", "2m", "70cm", "23cm", "13cm", "3cm"})
        grpAtas.Controls.Add(cboBand)

        grpAtas.Controls.Add(New Label() With {.Text = "Mode", .Location = New Point(210, 25), .AutoSize = True})
        cboMode.Location = New Point(207, 45)
        cboMode.Width = 90
        cboMode.Items.AddRange(New Object() {"SSB", "FM", "CW", "AM", "RTTY", "FT8", "FT4", "PSK31"})
        grpAtas.Controls.Add(cboMode)

        grpAtas.Controls.Add(New Label() With {.Text = "Prop. Mode", .Location = New Point(10, 75), .AutoSize = True})
        cboPropMode.Location = New Point(10, 95)
        cboPropMode.Width = 130
        ' The empty first entry lets the operator choose no propagation mode; it is saved as an
        ' empty string, just like having nothing selected.
        cboPropMode.Items.AddRange(New Object() {"", "SAT", "TROPO", "SPOR", "F2", "ES", "EME"})
        grpAtas.Controls.Add(cboPropMode)

        grpAtas.Controls.Add(New Label() With {.Text = "UTC", .Location = New Point(210, 75), .AutoSize = True})
        lblJamUtc.Text = "00:00:00"
        lblJamUtc.Location = New Point(210, 97)
        lblJamUtc.AutoSize = True
        lblJamUtc.Font = New Font("Consolas", 15, FontStyle.Bold)
        lblJamUtc.ForeColor = Color.Black
        grpAtas.Controls.Add(lblJamUtc)

        Dim grpKegiatan As New GroupBox()
        grpKegiatan.Text = "  Kegiatan Aktif"
        grpKegiatan.Location = New Point(345, 15)
        grpKegiatan.Size = New Size(560, 130)
        grpKegiatan.BackColor = WarnaBiruMuda
        grpKegiatan.ForeColor = WarnaBiruTua
        grpKegiatan.Font = New Font(Me.Font, FontStyle.Bold)
        AddHandler grpKegiatan.Paint, AddressOf GambarBorderTegas
        Me.Controls.Add(grpKegiatan)

        lblKegiatanNama.Location = New Point(10, 25)
        lblKegiatanNama.AutoSize = True
        lblKegiatanNama.Font = New Font(Me.Font.FontFamily, 12, FontStyle.Bold)
        lblKegiatanNama.ForeColor = WarnaBiruTua
        grpKegiatan.Controls.Add(lblKegiatanNama)

        lblCallsignInfo.Location = New Point(10, 55)
        lblCallsignInfo.AutoSize = True
        grpKegiatan.Controls.Add(lblCallsignInfo)

        btnGantiKegiatan.Text = "Ganti / Pilih Kegiatan"
        btnGantiKegiatan.Location = New Point(10, 85)
        btnGantiKegiatan.Size = New Size(140, 30)
        grpKegiatan.Controls.Add(btnGantiKegiatan)

        btnBukaCallbook.Text = "Buka Callbook"
        btnBukaCallbook.Location = New Point(155, 85)
        btnBukaCallbook.Size = New Size(110, 30)
        grpKegiatan.Controls.Add(btnBukaCallbook)

        btnEksporAdif.Text = "EKSPOR ADIF"
        btnEksporAdif.Location = New Point(270, 85)
        btnEksporAdif.Size = New Size(110, 30)
        grpKegiatan.Controls.Add(btnEksporAdif)

        btnEksporCabrillo.Text = "EKSPOR CABRILLO"
        btnEksporCabrillo.Location = New Point(385, 85)
        btnEksporCabrillo.Size = New Size(140, 30)
        grpKegiatan.Controls.Add(btnEksporCabrillo)

        Dim grpInput As New GroupBox()
        grpInput.Text = "  Input QSO"
        grpInput.Location = New Point(15, 155)
        grpInput.Size = New Size(890, 160)
        grpInput.BackColor = WarnaBiruMuda
        grpInput.ForeColor = WarnaBiruTua
        grpInput.Font = New Font(Me.Font, FontStyle.Bold)
        AddHandler grpInput.Paint, AddressOf GambarBorderTegas
        Me.Controls.Add(grpInput)

        grpInput.Controls.Add(New Label() With {.Text = "CALLSIGN", .Location = New Point(10, 25), .AutoSize = True})
        txtCallsignLawan.Location = New Point(10, 45)
        txtCallsignLawan.Width = 100
        ' Upper-casing at input means the lookup, the duplicate check and the saved record all see
        ' the same letter case for a callsign.
        txtCallsignLawan.CharacterCasing = CharacterCasing.Upper
        grpInput.Controls.Add(txtCallsignLawan)

        grpInput.Controls.Add(New Label() With {.Text = "RST Tx", .Location = New Point(120, 25), .AutoSize = True})
        ' Both reports default to 59. Saving does not clear them, so they carry over from one
        ' contact to the next.
        txtRstTx.Text = "59"
        txtRstTx.Location = New Point(120, 45)
        txtRstTx.Width = 45
        grpInput.Controls.Add(txtRstTx)

        grpInput.Controls.Add(New Label() With {.Text = "RST Rx", .Location = New Point(175, 25), .AutoSize = True})
        txtRstRx.Text = "59"
        txtRstRx.Location = New Point(175, 45)
        txtRstRx.Width = 45
        grpInput.Controls.Add(txtRstRx)

        grpInput.Controls.Add(New Label() With {.Text = "No.Tx", .Location = New Point(230, 25), .AutoSize = True})
        lblSerialTx.Text = "001"
        lblSerialTx.Location = New Point(233, 48)
        lblSerialTx.AutoSize = True
        lblSerialTx.Font = New Font(Me.Font, FontStyle.Bold)
        grpInput.Controls.Add(lblSerialTx)

        grpInput.Controls.Add(New Label() With {.Text = "No.Rx", .Location = New Point(280, 25), .AutoSize = True})
        txtSerialRcvd.Location = New Point(280, 45)
        txtSerialRcvd.Width = 60
        grpInput.Controls.Add(txtSerialRcvd)

        grpInput.Controls.Add(New Label() With {.Text = "GRID LOC", .Location = New Point(353, 25), .AutoSize = True})
        txtGridLawan.Location = New Point(353, 45)
        txtGridLawan.Width = 80
        txtGridLawan.CharacterCasing = CharacterCasing.Upper
        grpInput.Controls.Add(txtGridLawan)

        grpInput.Controls.Add(New Label() With {.Text = "Nama", .Location = New Point(447, 25), .AutoSize = True})
        txtNamaLawan.Location = New Point(447, 45)
        txtNamaLawan.Width = 240
        grpInput.Controls.Add(txtNamaLawan)

        grpInput.Controls.Add(New Label() With {.Text = "Provinsi", .Location = New Point(700, 25), .AutoSize = True})
        txtProvinsiLawan.Location = New Point(700, 45)
        txtProvinsiLawan.Width = 170
        grpInput.Controls.Add(txtProvinsiLawan)

        grpInput.Controls.Add(New Label() With {.Text = "Catatan", .Location = New Point(10, 80), .AutoSize = True})
        txtCatatan.Location = New Point(10, 100)
        txtCatatan.Width = 210
        grpInput.Controls.Add(txtCatatan)

        ' The dot's colour and visibility are driven by CekKoneksiOnline and the blink timer, not
        ' by this initial setup.
        lblDotOnline.Text = "●"
        lblDotOnline.Font = New Font(Me.Font.FontFamily, 12)
        lblDotOnline.ForeColor = Color.Green
        lblDotOnline.Location = New Point(225, 98)
        lblDotOnline.AutoSize = True
        grpInput.Controls.Add(lblDotOnline)

        lblTeksOnline.Text = "Online"
        lblTeksOnline.Location = New Point(245, 103)
        lblTeksOnline.AutoSize = True
        ' Reset to Regular because it would otherwise inherit the bold font of the input group.
        lblTeksOnline.Font = New Font(Me.Font, FontStyle.Regular)
        grpInput.Controls.Add(lblTeksOnline)

        chkPaksaOffline.Text = "Paksa Offline"
        chkPaksaOffline.Location = New Point(350, 103)
        chkPaksaOffline.AutoSize = True
        chkPaksaOffline.Font = New Font(Me.Font, FontStyle.Bold)
        chkPaksaOffline.ForeColor = WarnaBiruTua
        grpInput.Controls.Add(chkPaksaOffline)


        lblStatusCallbook.Location = New Point(10, 130)
        lblStatusCallbook.AutoSize = True
        lblStatusCallbook.ForeColor = Color.DarkGreen
        grpInput.Controls.Add(lblStatusCallbook)

        ' Stays empty until CekDupeLive finds a match, and is cleared again after each save.
        lblDupeWarning.Text = ""
        lblDupeWarning.Location = New Point(615, 108)
        lblDupeWarning.AutoSize = True
        lblDupeWarning.Font = New Font(Me.Font, FontStyle.Bold)
        lblDupeWarning.ForeColor = Color.Red
        grpInput.Controls.Add(lblDupeWarning)

        btnSimpanQso.Text = "SIMPAN / ENTER"
        btnSimpanQso.Location = New Point(730, 95)
        btnSimpanQso.Size = New Size(140, 40)
        btnSimpanQso.BackColor = WarnaBiruSedang
        btnSimpanQso.ForeColor = Color.White
        btnSimpanQso.FlatStyle = FlatStyle.Flat
        btnSimpanQso.Font = New Font(Me.Font, FontStyle.Bold)
        grpInput.Controls.Add(btnSimpanQso)

        dgvLog.Location = New Point(15, 325)
        dgvLog.Size = New Size(890, 305)
        dgvLog.ReadOnly = True
        dgvLog.AllowUserToAddRows = False
        ' Only the grid is anchored on all four sides, so it alone grows and shrinks when the form
        ' is resized; the group boxes keep their fixed places.
        dgvLog.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(dgvLog)

        Dim lblCopyright As New Label()
        lblCopyright.Text = "QSO Logger V 1.0  -  Power by EVVOVEL"
        lblCopyright.Font = New Font(Me.Font.FontFamily, 7, FontStyle.Italic)
        lblCopyright.ForeColor = Color.Gray
        lblCopyright.AutoSize = True
        lblCopyright.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ' The position comes from the client size at construction time. The bottom-right anchor
        ' then keeps the label the same distance from that corner after a resize.
        lblCopyright.Location = New Point(Me.ClientSize.Width - 220, Me.ClientSize.Height - 22)
        Me.Controls.Add(lblCopyright)
    End Sub

    ''' <summary>
    ''' Draws the frame in five lines and leaves a gap in the top edge for the caption. For a
    ''' caption measuring 90 px, the gap runs from x=8 to x=8+90+8=106. Lines sit at 1 and Width-2
    ''' so the 1.2 px pen stays inside the control.
    ''' </summary>
    Private Sub GambarBorderTegas(sender As Object, e As PaintEventArgs)
        Dim ctrl As Control = CType(sender, Control)
        Dim yTop As Integer = 8
        Dim labelWidth As Integer = TextRenderer.MeasureText(ctrl.Text, ctrl.Font).Width + 8
        Dim labelLeft As Integer = 8
        Dim labelRight As Integer = labelLeft + labelWidth

        Using pen As New Pen(WarnaBiruTua, 1.2F)
            e.Graphics.DrawLine(pen, 1, ctrl.Height - 2, 1, yTop) 'kiri
            e.Graphics.DrawLine(pen, ctrl.Width - 2, yTop, ctrl.Width - 2, ctrl.Height - 2) 'kanan
            e.Graphics.DrawLine(pen, 1, ctrl.Height - 2, ctrl.Width - 2, ctrl.Height - 2) 'bawah
            e.Graphics.DrawLine(pen, 1, yTop, labelLeft, yTop) ' atas kiri
            e.Graphics.DrawLine(pen, labelRight, yTop, ctrl.Width - 2, yTop) 'atas kanan
        End Using

    End Sub

    ''' <summary>
    ''' Shows the activity chooser modally. On OK it copies the choice into the state fields,
    ''' updates the header labels and reloads the log. On cancel the form closes only if no activity
    ''' was ever chosen; cancelling a change keeps the current activity.
    ''' </summary>
    Private Sub PilihKegiatan()
        Using frm As New FrmKegiatan()
            If frm.ShowDialog(Me) = DialogResult.OK Then
                kegiatanId = frm.KegiatanTerpilihId
                kegiatanNama = frm.KegiatanTerpilihNama
                callsignStasiun = frm.KegiatanTerpilihCallsignStasiun
                callsignOperator = frm.KegiatanTerpilihCallsignOperator
                gridStasiun = frm.KegiatanTerpilihGrid

                lblKegiatanNama.Text = kegiatanNama
                lblCallsignInfo.Text = "Callsign Stasiun: " & callsignStasiun & "   |   Operator: " & callsignOperator & "   |   Grid: " & gridStasiun
                MuatLog()
            Else
                If kegiatanId = -1 Then Me.Close()
            End If
        End Using
    End Sub

    Private Sub btnGantiKegiatan_Click(sender As Object, e As EventArgs) Handles btnGantiKegiatan.Click
        PilihKegiatan()
    End Sub
    ''' <summary>
    ''' Reloads the grid and the next serial number for the active activity. It runs after each
    ''' activity choice and after each save, so the serial label always comes from the database
    ''' rather than from a local counter.
    ''' </summary>
    Private Sub MuatLog()
        If kegiatanId = -1 Then Exit Sub
        dgvLog.DataSource = Database.GetQsoByKegiatan(kegiatanId)
        lblSerialTx.Text = Database.GetNextSerial(kegiatanId)
    End Sub

    ''' <summary>
    ''' Fills name, province and, if empty, grid from the callbook. The status text is repainted
    ''' first because the lookup runs on the UI thread and the label would not update until it
    ''' returned. A blank callsign exits before any lookup.
    ''' </summary>
    Private Sub CariCallsignSekarang()
        Dim callsignLawan As String = txtCallsignLawan.Text.Trim()
        If String.IsNullOrEmpty(callsignLawan) Then Exit Sub

        lblStatusCallbook.Text = "Mencari callsign..."
        lblStatusCallbook.Refresh()

        Dim hasil As CallbookResult

        If chkPaksaOffline.Checked Then
            hasil = CallbookService.CariCallsignLokalSaja(callsignLawan)
        Else
            hasil = CallbookService.CariCallsign(callsignLawan)  ' cek lokal + online + insert lokal
        End If

        ' A non-empty licence status other than AKTIF, after trimming and upper-casing, turns the
        ' status orange. So " aktif " still counts as active, while an empty status shows the
        ' normal green text with the level, if any.
        If hasil.Ditemukan Then
            txtNamaLawan.Text = hasil.Nama
            txtProvinsiLawan.Text = hasil.Provinsi
            ' A grid already in the box is left alone, so an operator who typed the grid before
            ' the lookup keeps it. Only a grid that was filled in is remembered in
            ' gridDariCallbook.
            If String.IsNullOrWhiteSpace(txtGridLawan.Text) Then
                txtGridLawan.Text = hasil.Grid
                gridDariCallbook = txtGridLawan.Text
            End If
            ' peringatan izin tidak aktif
            If Not String.IsNullOrEmpty(hasil.StatusIzin) AndAlso hasil.StatusIzin.Trim().ToUpper() <> "AKTIF" Then
                lblStatusCallbook.ForeColor = Color.DarkOrange
                lblStatusCallbook.Text = "Ditemukan (" & hasil.Sumber & ") - PERHATIAN: status izin " & hasil.StatusIzin
            Else
                lblStatusCallbook.ForeColor = Color.DarkGreen
                Dim teksStatus As String = "Ditemukan (" & hasil.Sumber & ")"
                If Not String.IsNullOrEmpty(hasil.Tingkat) Then
                    teksStatus &= " - " & hasil.Tingkat
                End If
                lblStatusCallbook.Text = teksStatus
            End If
        Else
            ' What an earlier lookup filled in belongs to another callsign. A grid the operator
            ' typed stays.
            txtNamaLawan.Clear()
            txtProvinsiLawan.Clear()
            ' Example: a lookup filled OI33 and the operator left it, so it matches and is
            ' cleared. If the operator had changed it to OI34, it no longer matches and stays.
            If txtGridLawan.Text = gridDariCallbook Then txtGridLawan.Clear()
            gridDariCallbook = ""
            lblStatusCallbook.ForeColor = Color.DarkRed
            lblStatusCallbook.Text = "Callsign tidak ditemukan di lokal maupun online. Isi manual."
        End If
    End Sub

    ''' <summary>
    ''' The warning is cleared first, so an old warning disappears as soon as the activity,
    ''' callsign, band or mode is missing. The database is asked only when all four are present.
    ''' </summary>
    Private Sub CekDupeLive()
        lblDupeWarning.Text = ""
        If kegiatanId = -1 Then Exit Sub
        Dim callsignLawan As String = txtCallsignLawan.Text.Trim()
        If String.IsNullOrEmpty(callsignLawan) Then Exit Sub
        If cboBand.SelectedItem Is Nothing Then Exit Sub
        If cboMode.SelectedItem Is Nothing Then Exit Sub

        If Database.IsDupeQso(kegiatanId, callsignLawan, cboBand.SelectedItem.ToString(), cboMode.SelectedItem.ToString()) Then
            lblDupeWarning.Text = "⚠ DUPE!"
        End If
    End Sub

    ''' <summary>
    ''' The duplicate check runs on every change, but the callbook lookup is only armed from the
    ''' fourth trimmed character. Typing YB1 leaves the timer stopped, and YB1A starts it; for
    ''' shorter callsigns, only leaving the box triggers a lookup.
    ''' </summary>
    Private Sub txtCallsignLawan_TextChanged(sender As Object, e As EventArgs) Handles txtCallsignLawan.TextChanged
        CekDupeLive()
        tmrDebounceCallsign.Stop()
        If txtCallsignLawan.Text.Trim().Length >= 4 Then
            tmrDebounceCallsign.Start()
        End If
    End Sub

    Private Sub cboBand_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboBand.SelectedIndexChanged
        CekDupeLive()
    End Sub

    Private Sub cboMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboMode.SelectedIndexChanged
        CekDupeLive()
    End Sub

    ''' <summary>
    ''' The timer is stopped before the lookup so it acts as a one-shot delay and does not repeat
    ''' every 700 ms.
    ''' </summary>
    Private Sub tmrDebounceCallsign_Tick(sender As Object, e As EventArgs) Handles tmrDebounceCallsign.Tick
        tmrDebounceCallsign.Stop()
        CariCallsignSekarang()
    End Sub

    ''' <summary>
    ''' Stopping the pending timer keeps the same callsign from being looked up twice. Clicking the
    ''' save button moves focus away and so runs this lookup before the click handler reads the
    ''' fields; pressing Enter does not leave the box.
    ''' </summary>
    Private Sub txtCallsignLawan_Leave(sender As Object, e As EventArgs) Handles txtCallsignLawan.Leave
        tmrDebounceCallsign.Stop()
        'Mencari callsign ketika user pindah dari field callsign
        If Not String.IsNullOrWhiteSpace(txtCallsignLawan.Text) Then
            CariCallsignSekarang()
        End If
    End Sub

    ''' <summary>
    ''' Forced offline sets the status without asking the network. Otherwise Network.IsAvailable is
    ''' read, and any exception counts as offline. When online, only the text is set here; the dot's
    ''' colour and blinking are left to tmrBlink_Tick.
    ''' </summary>
    Private Sub CekKoneksiOnline()
        'cek paksa offline
        'secara otomatis cek ada koneksi internet atau tidak
        If chkPaksaOffline.Checked Then
            statusOnlineSaatIni = False
            lblTeksOnline.Text = "Offline (Manual)"
            lblDotOnline.ForeColor = Color.Gray
            lblDotOnline.Visible = True
            Exit Sub
        End If

        '   true / false
        Try
            statusOnlineSaatIni = My.Computer.Network.IsAvailable
        Catch
            statusOnlineSaatIni = False
        End Try
        'konverter boolean ke teks
        lblTeksOnline.Text = If(statusOnlineSaatIni, "Online", "Offline")
        'atur warna dot dasar 
        If Not statusOnlineSaatIni Then
            lblDotOnline.ForeColor = Color.Gray
            lblDotOnline.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Re-checks every 5 seconds, so a dropped or restored network shows within about that delay.
    ''' </summary>
    Private Sub tmrCekOnline_Tick(sender As Object, e As EventArgs) Handles tmrCekOnline.Tick
        CekKoneksiOnline()
    End Sub
    ''' <summary>
    ''' Applies the checkbox at once instead of waiting up to 5 seconds for the next timer check.
    ''' </summary>
    Private Sub chkPaksaOffline_CheckedChanged(sender As Object, e As EventArgs) Handles chkPaksaOffline.CheckedChanged
        CekKoneksiOnline()
    End Sub

    ''' <summary>
    ''' Each 500 ms tick toggles visibility, giving one full on-off blink per second while online.
    ''' The checkbox is also checked so forcing offline greys the dot on the next tick, even if the
    ''' status field has not been refreshed yet.
    ''' </summary>
    Private Sub tmrBlink_Tick(sender As Object, e As EventArgs) Handles tmrBlink.Tick
        If statusOnlineSaatIni AndAlso Not chkPaksaOffline.Checked Then
            lblDotOnline.ForeColor = Color.LimeGreen
            lblDotOnline.Visible = Not lblDotOnline.Visible
        Else
            lblDotOnline.ForeColor = Color.Gray
            lblDotOnline.Visible = True
        End If

    End Sub
    Private Sub tmrJamUtc_Tick(sender As Object, e As EventArgs) Handles tmrJamUtc.Tick
        lblJamUtc.Text = DateTime.UtcNow.ToString("HH:mm:ss")
    End Sub
    Private Sub btnBukaCallbook_Click(sender As Object, e As EventArgs) Handles btnBukaCallbook.Click
        Using frm As New FrmCallbook()
            frm.ShowDialog(Me)
        End Using
    End Sub
    ''' <summary>
    ''' The save only proceeds with an active activity, a callsign, a band and a mode. A duplicate
    ''' asks for confirmation and No abandons the save. Date and time are taken in UTC at the moment
    ''' of saving. Afterwards the per-contact fields are cleared, while frequency, band, mode,
    ''' propagation mode and reports stay for the next contact.
    ''' </summary>
    Private Sub btnSimpanQso_Click(sender As Object, e As EventArgs) Handles btnSimpanQso.Click
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif. Pilih kegiatan dulu.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(txtCallsignLawan.Text) OrElse cboBand.SelectedItem Is Nothing OrElse cboMode.SelectedItem Is Nothing Then
            MessageBox.Show("Callsign, Band, dan Mode wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim callsignLawan As String = txtCallsignLawan.Text.Trim()
        Dim band As String = cboBand.SelectedItem.ToString()
        Dim mode As String = cboMode.SelectedItem.ToString()

        If Database.IsDupeQso(kegiatanId, callsignLawan, band, mode) Then
            Dim hasil As DialogResult = MessageBox.Show(callsignLawan & " sudah pernah di-log di band " & band & " mode " & mode & " pada kegiatan ini." & vbCrLf & "Tetap simpan sebagai QSO baru?", "Dupe Terdeteksi", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If hasil = DialogResult.No Then Exit Sub
        End If

        ' A propagation mode with nothing selected is sent as an empty string through the If
        ' coalesce. The sent serial is the label text set by MuatLog.
        Database.InsertQso(kegiatanId, callsignLawan, band, txtFreq.Text.Trim(), "", mode, If(cboPropMode.SelectedItem, "").ToString(), "", DateTime.UtcNow.ToString("yyyy-MM-dd"), DateTime.UtcNow.ToString("HH:mm:ss"), txtRstTx.Text.Trim(), txtRstRx.Text.Trim(), lblSerialTx.Text.Trim(), txtSerialRcvd.Text.Trim(), txtGridLawan.Text.Trim(), txtNamaLawan.Text.Trim(), txtProvinsiLawan.Text.Trim(), txtCatatan.Text.Trim())

        ' The contact is written to the local callbook only when a name is present, tagged MANUAL,
        ' so a later lookup of the same callsign can find these details.
        If Not String.IsNullOrWhiteSpace(txtNamaLawan.Text) Then
            Database.UpsertCallbookLocal(callsignLawan, txtNamaLawan.Text.Trim(), txtProvinsiLawan.Text.Trim(), txtGridLawan.Text.Trim(), "", "MANUAL")
        End If

        ' Clearing the callsign fires TextChanged, which clears the duplicate warning and leaves
        ' the lookup timer stopped because the length is now zero.
        txtCallsignLawan.Clear()
        txtGridLawan.Clear()
        gridDariCallbook = ""
        txtNamaLawan.Clear()
        txtProvinsiLawan.Clear()
        txtCatatan.Clear()
        txtSerialRcvd.Clear()
        lblStatusCallbook.Text = ""
        lblDupeWarning.Text = ""
        txtCallsignLawan.Focus()

        ' Reloading last shows the new row and moves the serial label on to the next number.
        MuatLog()
    End Sub

    ''' <summary>
    ''' The ADIF export needs an active activity; the default file name is the activity name made
    ''' safe for the file system. An export exception is shown as a message instead of ending the
    ''' program.
    ''' </summary>
    Private Sub btnEksporAdif_Click(sender As Object, e As EventArgs) Handles btnEksporAdif.Click
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using dlg As New SaveFileDialog()
            dlg.Filter = "ADIF File (*.adi)|*.adi"
            dlg.FileName = BersihkanNamaFile(kegiatanNama) & ".adi"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Try
                ExportLog.EksporAdif(kegiatanId, callsignStasiun, gridStasiun, dlg.FileName)
                MessageBox.Show("Berhasil ekspor ke:" & vbCrLf & dlg.FileName, "Sukses", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("Gagal ekspor ADIF: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The Cabrillo header dialog comes before the save dialog, and cancelling either one stops
    ''' without writing. The nested Using keeps frmInfo alive, so its Hasil can still be read after
    ''' the file name is chosen.
    ''' </summary>
    Private Sub btnEksporCabrillo_Click(sender As Object, e As EventArgs) Handles btnEksporCabrillo.Click
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using frmInfo As New FrmCabrilloInfo(kegiatanNama)
            If frmInfo.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Using dlg As New SaveFileDialog()
                dlg.Filter = "Cabrillo Log (*.log)|*.log|Semua File (*.*)|*.*"
                dlg.FileName = BersihkanNamaFile(kegiatanNama) & ".log"
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                Try
                    ExportLog.EksporCabrillo(kegiatanId, callsignStasiun, frmInfo.Hasil, dlg.FileName)
                    MessageBox.Show("Berhasil ekspor ke:" & vbCrLf & dlg.FileName, "Sukses", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Gagal ekspor Cabrillo: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Replaces each character the file system forbids in names with an underscore, and falls back
    ''' to log when the result is blank. Example: Contest: 2m/70cm becomes Contest_ 2m_70cm, and an
    ''' all-space name becomes log.
    ''' </summary>
    Private Function BersihkanNamaFile(nama As String) As String
        For Each c As Char In IO.Path.GetInvalidFileNameChars()
            nama = nama.Replace(c, "_"c)
        Next
        Return If(String.IsNullOrWhiteSpace(nama), "log", nama)
    End Function
End Class
