' Builds a fixed-size dialog in code that collects contest log header details and hands them back
' to the caller as an InfoCabrillo in Hasil. The constructor stacks each label and its input down
' the form using a running y offset, with TambahField and TambahLabel doing the placement. The
' caller reads Hasil after the dialog closes. Hasil is rebuilt only when EKSPOR is pressed, which
' also sets DialogResult to OK. BATAL sets Cancel and leaves Hasil as it was.
Partial Public Class FrmCabrilloInfo

    ''' <summary>
    ''' Starts as an empty InfoCabrillo and is replaced only in btnOk_Click, so after a cancel the
    ''' caller still sees the empty instance unless OK was pressed earlier.
    ''' </summary>
    Public Property Hasil As New InfoCabrillo()

    Public Sub New(namaKegiatanDefault As String)
        Me.Text = "Info Cabrillo"
        Me.Width = 420
        Me.Height = 570
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' y is the top of the next label, and each input sits 20 pixels below its label. For
        ' example, the first label is at 15, its box at 35, and y then moves on by 45 to 60.
        Dim y As Integer = 15

        TambahField("Nama Kontes / Kegiatan", txtNamaKontes, y)
        ' The caller's activity name is prefilled but stays editable.
        txtNamaKontes.Text = namaKegiatanDefault
        y += 45

        TambahLabel("Kategori Operator", y)
        cboKategoriOperator.Location = New Point(15, y + 20)
        cboKategoriOperator.Width = 370
        cboKategoriOperator.Items.AddRange({"SINGLE-OP", "MULTI-OP", "CHECKLOG"})
        ' Each list starts with its first item selected. btnOk_Click reads the list's text, so a
        ' value typed in is taken as it stands.
        cboKategoriOperator.SelectedIndex = 0
        Me.Controls.Add(cboKategoriOperator)
        y += 45

        TambahLabel("Kategori Band", y)
        cboKategoriBand.Location = New Point(15, y + 20)
        cboKategoriBand.Width = 370
        cboKategoriBand.Items.AddRange({"ALL", "40M", "20M", "15M", "10M", "2M", "70CM"})
        cboKategoriBand.SelectedIndex = 0
        Me.Controls.Add(cboKategoriBand)
        y += 45

        TambahLabel("Kategori Power", y)
        cboKategoriPower.Location = New Point(15, y + 20)
        cboKategoriPower.Width = 370
        cboKategoriPower.Items.AddRange({"HIGH", "LOW", "QRP"})
        cboKategoriPower.SelectedIndex = 0
        Me.Controls.Add(cboKategoriPower)
        y += 45

        TambahLabel("Kategori Mode", y)
        cboKategoriMode.Location = New Point(15, y + 20)
        cboKategoriMode.Width = 370
        cboKategoriMode.Items.AddRange({"SSB", "CW", "FM", "MIXED", "DIGITAL"})
        cboKategoriMode.SelectedIndex = 0
        Me.Controls.Add(cboKategoriMode)
        y += 45

        TambahField("Nama Operator", txtNamaOperator, y)
        y += 45
        TambahField("Klub (opsional)", txtKlub, y)
        y += 45
        TambahField("Alamat", txtAlamat, y)
        y += 45
        TambahField("Kota", txtKota, y)
        y += 45
        TambahField("Provinsi", txtProvinsi, y)
        ' The larger 55-pixel step after the last field leaves a gap above the buttons.
        y += 55

        btnOk.Text = "EKSPOR"
        btnOk.Location = New Point(15, y)
        btnOk.Size = New Size(180, 35)
        Me.Controls.Add(btnOk)

        btnBatal.Text = "BATAL"
        ' The two 180-wide buttons at x 15 and 205 leave a 10-pixel gap and end at 385, the same
        ' right edge as the 370-wide inputs.
        btnBatal.Location = New Point(205, y)
        btnBatal.Size = New Size(180, 35)
        Me.Controls.Add(btnBatal)
    End Sub

    Private Sub TambahLabel(teks As String, y As Integer)
        Dim lbl As New Label()
        lbl.Text = teks
        lbl.Location = New Point(15, y)
        lbl.AutoSize = True
        Me.Controls.Add(lbl)
    End Sub

    ''' <summary>
    ''' Puts the caption at y and the text box 20 pixels below it, full width. The text box is added
    ''' to the form, not created here.
    ''' </summary>
    Private Sub TambahField(label As String, txt As TextBox, y As Integer)
        TambahLabel(label, y)
        txt.Location = New Point(15, y + 20)
        txt.Width = 370
        Me.Controls.Add(txt)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' Every value is trimmed, so blank optional fields such as Klub become empty strings.
        ' Negara has no input and is always set to "Indonesia".
        Hasil = New InfoCabrillo() With {
            .NamaKontes = txtNamaKontes.Text.Trim(),
            .KategoriOperator = cboKategoriOperator.Text.Trim(),
            .KategoriBand = cboKategoriBand.Text.Trim(),
            .KategoriPower = cboKategoriPower.Text.Trim(),
            .KategoriMode = cboKategoriMode.Text.Trim(),
            .NamaOperator = txtNamaOperator.Text.Trim(),
            .Klub = txtKlub.Text.Trim(),
            .Alamat = txtAlamat.Text.Trim(),
            .Kota = txtKota.Text.Trim(),
            .Provinsi = txtProvinsi.Text.Trim(),
            .Negara = "Indonesia"
        }
        ' Setting DialogResult lets a caller using ShowDialog distinguish export from cancel.
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnBatal_Click(sender As Object, e As EventArgs) Handles btnBatal.Click
        ' Hasil is not touched here, so any earlier result is kept.
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
