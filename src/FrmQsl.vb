''' <summary>
''' Dialog that previews and generates QSL card images for one selected QSO or for every QSO of an
''' activity, and can also write a web download page. The constructor stores its inputs, builds the
''' controls in Susun and then draws the first preview. PerbaruiPratinjau redraws the preview from
''' the current message and background, and the two background buttons call it after changing the
''' background files. btnBuat_Click builds the list of QSOs, asks for a base folder, saves one JPG
''' per QSO through QslCard into a per-activity subfolder, and optionally adds the web page.
''' </summary>
Public Class FrmQsl

    Private ReadOnly semua As List(Of DataQsl)
    Private ReadOnly terpilih As DataQsl
    Private ReadOnly stasiun As String
    Private ReadOnly kegiatan As String

    Public Sub New(dataSemua As List(Of DataQsl), dataTerpilih As DataQsl, callStasiun As String, namaKegiatan As String)
        semua = dataSemua
        terpilih = dataTerpilih
        stasiun = callStasiun
        kegiatan = namaKegiatan
        Text = "QSL Card"
        ClientSize = New Drawing.Size(760, 470)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Font = New Drawing.Font("Segoe UI", 9.75!)
        BackColor = QslCard.WarnaPanel
        ForeColor = QslCard.WarnaTua

        ' Susun must run first because PerbaruiPratinjau reads txtPesan and writes to lblLatar and
        ' picPratinjau, so the first preview already shows the default message set in Susun.
        Susun()
        PerbaruiPratinjau()
    End Sub

    Private Sub Susun()
        ' Pratinjau kartu di kiri.
        picPratinjau.Location = New Drawing.Point(15, 15)
        picPratinjau.Size = New Drawing.Size(434, 279)
        picPratinjau.SizeMode = PictureBoxSizeMode.Zoom
        picPratinjau.BorderStyle = BorderStyle.FixedSingle
        picPratinjau.BackColor = Drawing.Color.White
        Controls.Add(picPratinjau)

        Dim xKanan = 465

        ' Pilihan cakupan.
        Controls.Add(New Label() With {.Text = "Buat QSL untuk:", .Location = New Drawing.Point(xKanan, 15), .AutoSize = True, .Font = New Drawing.Font(Font, Drawing.FontStyle.Bold)})
        rdoTerpilih.Location = New Drawing.Point(xKanan, 40)
        rdoTerpilih.AutoSize = True
        ' With no selected QSO this option is disabled, and the check on the next line falls back
        ' to all QSOs.
        rdoTerpilih.Text = If(terpilih IsNot Nothing, "QSO dipilih (" & terpilih.KeCall & ")", "QSO dipilih (tidak ada)")
        rdoTerpilih.Enabled = (terpilih IsNot Nothing)
        Controls.Add(rdoTerpilih)
        rdoSemua.Location = New Drawing.Point(xKanan, 66)
        rdoSemua.AutoSize = True
        rdoSemua.Text = "Semua QSO kegiatan ini (" & semua.Count & ")"
        Controls.Add(rdoSemua)
        If terpilih IsNot Nothing Then rdoTerpilih.Checked = True Else rdoSemua.Checked = True
        ' Only one handler is needed because the two radio buttons share a container and toggle
        ' together, so rdoTerpilih's CheckedChanged also fires when rdoSemua changes; the web
        ' option is available only in all-QSO mode.
        AddHandler rdoTerpilih.CheckedChanged,
            Sub()
                chkWeb.Enabled = rdoSemua.Checked
            End Sub

        ' Pesan.
        Controls.Add(New Label() With {.Text = "Pesan di kartu:", .Location = New Drawing.Point(xKanan, 104), .AutoSize = True, .Font = New Drawing.Font(Font, Drawing.FontStyle.Bold)})
        txtPesan.Location = New Drawing.Point(xKanan, 126)
        txtPesan.Width = 280
        txtPesan.Text = "TNX QSO 73!"
        ' The preview is redrawn only when the message box loses focus, not on every keystroke,
        ' because each redraw renders a whole card.
        AddHandler txtPesan.Leave,
            Sub()
                PerbaruiPratinjau()
            End Sub
        Controls.Add(txtPesan)

        ' Latar.
        Controls.Add(New Label() With {.Text = "Desain kartu:", .Location = New Drawing.Point(xKanan, 166), .AutoSize = True, .Font = New Drawing.Font(Font, Drawing.FontStyle.Bold)})
        lblLatar.Location = New Drawing.Point(xKanan, 188)
        lblLatar.Size = New Drawing.Size(280, 36)
        Controls.Add(lblLatar)
        Dim btnLatar As New Button() With {.Text = "Pilih gambar latar...", .Location = New Drawing.Point(xKanan, 226), .Size = New Drawing.Size(160, 30)}
        QslCard.GayaTombol(btnLatar, False)
        AddHandler btnLatar.Click, AddressOf btnLatar_Click
        Controls.Add(btnLatar)
        Dim btnHapusLatar As New Button() With {.Text = "Pakai bawaan", .Location = New Drawing.Point(xKanan + 166, 226), .Size = New Drawing.Size(114, 30)}
        QslCard.GayaTombol(btnHapusLatar, False)
        AddHandler btnHapusLatar.Click, AddressOf btnHapusLatar_Click
        Controls.Add(btnHapusLatar)

        ' Opsi web.
        chkWeb.Location = New Drawing.Point(15, 310)
        chkWeb.AutoSize = True
        chkWeb.Text = "Buat juga halaman download web (index.html + data.js) untuk diunggah ke server"
        chkWeb.Checked = True
        ' The handler fires only on later changes, so the initial enabled state is set here from
        ' the radio chosen earlier.
        chkWeb.Enabled = rdoSemua.Checked
        Controls.Add(chkWeb)

        Dim infoWeb As New Label() With {
            .Text = "Hasil disimpan di folder pilihan Anda, dalam subfolder QSL_<nama kegiatan>. Unggah seluruh isi subfolder itu ke server, lalu bagikan link-nya. Rekan QSO cukup mengetik callsign-nya untuk mengunduh kartu.",
            .Location = New Drawing.Point(15, 338),
            .Size = New Drawing.Size(730, 40)
        }
        infoWeb.ForeColor = Drawing.Color.FromArgb(120, 85, 50)
        Controls.Add(infoWeb)

        ' Status.
        lblStatus.Location = New Drawing.Point(15, 384)
        lblStatus.Size = New Drawing.Size(500, 22)
        lblStatus.Font = New Drawing.Font(Font, Drawing.FontStyle.Bold)
        lblStatus.ForeColor = Drawing.Color.DarkGreen
        Controls.Add(lblStatus)

        Dim btnBuat As New Button() With {.Text = "BUAT QSL", .Location = New Drawing.Point(530, 420), .Size = New Drawing.Size(110, 36)}
        QslCard.GayaTombol(btnBuat, True)
        btnBuat.Font = New Drawing.Font(Font, Drawing.FontStyle.Bold)
        AddHandler btnBuat.Click, AddressOf btnBuat_Click
        Controls.Add(btnBuat)
        Dim btnTutup As New Button() With {.Text = "Tutup", .Location = New Drawing.Point(648, 420), .Size = New Drawing.Size(97, 36), .DialogResult = DialogResult.Cancel}
        QslCard.GayaTombol(btnTutup, False)
        Controls.Add(btnTutup)
        CancelButton = btnTutup
    End Sub

    Private Sub PerbaruiPratinjau()
        Dim namaLatar = QslCard.PathLatar()
        ' An empty path from QslCard.PathLatar means no custom background, so the built-in design
        ' is named instead.
        lblLatar.Text = If(namaLatar = "", "Desain bawaan (tema kayu).", "Gambar latar: " & IO.Path.GetFileName(namaLatar))
        ' The preview uses the selected QSO, else the first QSO of the activity; with neither, it
        ' returns early and leaves the preview empty.
        Dim contoh As DataQsl = If(terpilih IsNot Nothing, terpilih, If(semua.Count > 0, semua(0), Nothing))
        If contoh Is Nothing Then Return
        contoh.Pesan = txtPesan.Text.Trim()
        ' The old image is kept and disposed only after the new one is assigned, so the PictureBox
        ' never holds a disposed image and each redraw frees the previous bitmap.
        Dim gambar = picPratinjau.Image
        picPratinjau.Image = QslCard.Gambar(contoh)
        If gambar IsNot Nothing Then gambar.Dispose()
    End Sub

    Private Sub btnLatar_Click(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Title = "Pilih gambar latar QSL (disarankan 1400 x 900 piksel)"
            dlg.Filter = "Gambar (*.jpg;*.png)|*.jpg;*.jpeg;*.png"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Old background files are deleted first so a file with a different extension does
                ' not remain beside the new one.
                HapusFileLatar()
                ' Only .png keeps its extension; .jpg, .jpeg or any other name is saved as .jpg,
                ' so "foto.JPEG" becomes qsl_latar.jpg in the startup folder.
                Dim ekstensi = If(IO.Path.GetExtension(dlg.FileName).ToLower() = ".png", ".png", ".jpg")
                IO.File.Copy(dlg.FileName, IO.Path.Combine(Application.StartupPath, "qsl_latar" & ekstensi), True)
                ' QslCard.ResetLatar is called after every change to the background files and
                ' before the preview is redrawn, here and in btnHapusLatar_Click.
                QslCard.ResetLatar()
                PerbaruiPratinjau()
            Catch ex As Exception
                MessageBox.Show("Gagal memasang gambar latar: " & ex.Message, "QSL Card", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub btnHapusLatar_Click(sender As Object, e As EventArgs)
        HapusFileLatar()
        QslCard.ResetLatar()
        PerbaruiPratinjau()
    End Sub

    Private Sub HapusFileLatar()
        ' The list also covers .jpeg, although btnLatar_Click never writes that name.
        For Each nama In {"qsl_latar.jpg", "qsl_latar.png", "qsl_latar.jpeg"}
            Dim p = IO.Path.Combine(Application.StartupPath, nama)
            If IO.File.Exists(p) Then IO.File.Delete(p)
        Next
    End Sub

    Private Sub btnBuat_Click(sender As Object, e As EventArgs)
        Dim daftar As New List(Of DataQsl)
        ' If the selected-QSO option is checked but nothing is selected, the code falls through to
        ' all QSOs; an empty result stops below with a message.
        If rdoTerpilih.Checked AndAlso terpilih IsNot Nothing Then
            daftar.Add(terpilih)
        Else
            daftar.AddRange(semua)
        End If
        If daftar.Count = 0 Then
            MessageBox.Show("Belum ada QSO di kegiatan ini.", "QSL Card", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim folderDasar As String
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Pilih folder untuk menyimpan QSL Card"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            folderDasar = dlg.SelectedPath
        End Using

        ' Each run of characters other than ASCII letters and digits becomes one underscore, with
        ' edge underscores trimmed, so "Field Day #3" gives QSL_Field_Day_3; a null activity is
        ' treated as empty.
        Dim namaFolder = "QSL_" & System.Text.RegularExpressions.Regex.Replace(If(kegiatan, ""), "[^A-Za-z0-9]+", "_").Trim("_"c)
        ' An activity name with no usable characters leaves just "QSL_", so the station call is
        ' used instead.
        If namaFolder = "QSL_" Then namaFolder = "QSL_" & stasiun
        Dim folder = IO.Path.Combine(folderDasar, namaFolder)

        ' Cancelling the folder dialog returns before this point, so the cursor is only changed
        ' inside the Try whose Finally restores it.
        Cursor = Cursors.WaitCursor
        Try
            IO.Directory.CreateDirectory(folder)
            Dim pesan = txtPesan.Text.Trim()
            For i = 0 To daftar.Count - 1
                Dim d = daftar(i)
                ' The same trimmed message is written to every QSO in the list before its card is
                ' drawn.
                d.Pesan = pesan
                ' Each card bitmap is disposed right after it is saved, so only one is held in
                ' memory at a time.
                Using gambar = QslCard.Gambar(d)
                    QslCard.SimpanJpg(gambar, IO.Path.Combine(folder, QslCard.NamaFile(d)))
                End Using
                lblStatus.Text = "Membuat kartu " & (i + 1) & " dari " & daftar.Count & "..."
                ' The loop runs on the UI thread without pumping messages, so Refresh forces the
                ' progress text to repaint between cards.
                lblStatus.Refresh()
            Next

            ' The web page is written only in all-QSO mode, even if the checkbox stayed checked
            ' while disabled.
            Dim adaWeb = chkWeb.Checked AndAlso rdoSemua.Checked
            If adaWeb Then QslCard.TulisHalamanWeb(folder, stasiun, kegiatan, daftar)

            lblStatus.Text = daftar.Count & " QSL Card dibuat" & If(adaWeb, " + halaman download web.", ".")
            Dim jawabLanjut = MessageBox.Show(lblStatus.Text & vbCrLf & vbCrLf & "Disimpan di:" & vbCrLf & folder & vbCrLf & vbCrLf & "Buka foldernya sekarang?", "QSL Card", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
            If jawabLanjut = DialogResult.Yes Then
                ' The folder path is wrapped in quotes so a path with spaces reaches Explorer as a
                ' single argument.
                Process.Start("explorer.exe", """" & folder & """")
            End If
        Catch ex As Exception
            ' Any failure while creating the folder, saving a card or writing the web page ends
            ' the run here; cards saved before the failure stay on disk.
            MessageBox.Show("Gagal membuat QSL Card: " & ex.Message, "QSL Card", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

End Class
