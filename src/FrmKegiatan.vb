' A window that lists activity records from Database.GetKegiatanList in a grid and lets the user
' add, change, delete or pick one. The constructor builds the controls in code and then loads the
' list. Clicking a row copies its values into the text boxes and keeps its Id in idSedangDiedit;
' the change and delete buttons need that Id. Adding, changing and deleting each call Database and
' then MuatData, which rebinds the grid and clears the edit state. The pick button copies the
' grid's current row into the public properties, sets DialogResult to OK and closes the form.
Imports System.IO

Public Class FrmKegiatan

    ''' <summary>
    ''' These five properties keep their defaults of -1 and empty strings unless
    ''' btnPilihGunakan_Click finishes, so a caller can check for an Id of -1 to see that nothing
    ''' was picked.
    ''' </summary>
    Public Property KegiatanTerpilihId As Integer = -1
    Public Property KegiatanTerpilihNama As String = ""
    Public Property KegiatanTerpilihCallsignStasiun As String = ""
    Public Property KegiatanTerpilihCallsignOperator As String = ""
    Public Property KegiatanTerpilihGrid As String = ""

    ''' <summary>
    ''' The Id of the row shown in the text boxes, or -1 when no row is loaded. The selection
    ''' handler sets it, ResetForm clears it, and the change and delete buttons refuse to run while
    ''' it is -1.
    ''' </summary>
    Private idSedangDiedit As Integer = -1

    Public Sub New()
        MyBase.New()

        Me.Text = "Buku Log"
        Me.Width = 900
        Me.Height = 560
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = WarnaBiruMudaForm

        ' The icon is optional: if the file is not in the startup folder, the form keeps its
        ' default icon.
        Dim pathIcon As String = Path.Combine(Application.StartupPath, "qso2 (2).ico")
        If File.Exists(pathIcon) Then
            Me.Icon = New Icon(pathIcon)
        End If

        SusunTampilan()
        MuatData()
    End Sub

    Private Sub SusunTampilan()
        ' A single & would mark the next letter as a keyboard shortcut, so && is needed to show an
        ' actual ampersand.
        btnPilihGunakan.Text = "PILIH && GUNAKAN"
        btnPilihGunakan.Location = New Point(20, 15)
        btnPilihGunakan.Size = New Size(840, 40)
        btnPilihGunakan.Font = New Font(Me.Font, FontStyle.Bold)
        btnPilihGunakan.BackColor = WarnaBiruSedang
        btnPilihGunakan.ForeColor = Color.White
        btnPilihGunakan.FlatStyle = FlatStyle.Flat
        Me.Controls.Add(btnPilihGunakan)

        lblJumlah.Location = New Point(20, 65)
        lblJumlah.AutoSize = True
        lblJumlah.Font = New Font(Me.Font, FontStyle.Bold)
        Me.Controls.Add(lblJumlah)

        ' Each label sits at y with its text box 20 pixels below, and y steps 55 per field:
        ' 100/120, 155/175, 210/230 and 265/285. The buttons then sit at 325 and 370.
        Dim y As Integer = 100
        Dim lblKegiatan As New Label
        lblKegiatan.Text = "Kegiatan" : lblKegiatan.Location = New Point(20, y) : lblKegiatan.AutoSize = True : Me.Controls.Add(lblKegiatan)
        txtNamaKegiatan.Location = New Point(20, y + 20)
        txtNamaKegiatan.Width = 220
        Me.Controls.Add(txtNamaKegiatan)

        y = y + 55
        Dim lblCallsignStasiun As New Label
        lblCallsignStasiun.Text = "Callsign Stasiun" : lblCallsignStasiun.Location = New Point(20, y) : lblCallsignStasiun.AutoSize = True : Me.Controls.Add(lblCallsignStasiun)
        txtCallsignStasiun.Location = New Point(20, y + 20)
        txtCallsignStasiun.Width = 220
        ' Upper-case casing converts the text as it is typed, so callsigns and grid values reach
        ' Database already in capitals.
        txtCallsignStasiun.CharacterCasing = CharacterCasing.Upper
        Me.Controls.Add(txtCallsignStasiun)

        y = y + 55
        Dim lblCallsignOperator As New Label
        lblCallsignOperator.Text = "Callsign Operator" : lblCallsignOperator.Location = New Point(20, y) : lblCallsignOperator.AutoSize = True : Me.Controls.Add(lblCallsignOperator)
        txtCallsignOperator.Location = New Point(20, y + 20)
        txtCallsignOperator.Width = 220
        txtCallsignOperator.CharacterCasing = CharacterCasing.Upper
        Me.Controls.Add(txtCallsignOperator)

        y = y + 55
        Dim lblGrid As New Label
        lblGrid.Text = "Posisi Grid" : lblGrid.Location = New Point(20, y) : lblGrid.AutoSize = True : Me.Controls.Add(lblGrid)
        txtGrid.Location = New Point(20, y + 20)
        txtGrid.Width = 220
        txtGrid.CharacterCasing = CharacterCasing.Upper
        Me.Controls.Add(txtGrid)

        y = y + 60
        btnTambah.Text = "TAMBAH"
        btnTambah.Location = New Point(20, y)
        btnTambah.Size = New Size(105, 35)
        Me.Controls.Add(btnTambah)

        btnUbah.Text = "UBAH"
        btnUbah.Location = New Point(135, y)
        btnUbah.Size = New Size(105, 35)
        Me.Controls.Add(btnUbah)

        y = y + 45
        btnHapus.Text = "HAPUS"
        btnHapus.Location = New Point(20, y)
        btnHapus.Size = New Size(105, 35)
        Me.Controls.Add(btnHapus)

        btnBatal.Text = "BATAL"
        btnBatal.Location = New Point(135, y)
        btnBatal.Size = New Size(105, 35)
        Me.Controls.Add(btnBatal)

        ' The grid sits to the right of the 220-pixel edit column. It is read-only, so every edit
        ' goes through the text boxes and buttons, and its four-way anchor lets it grow with the
        ' form.
        dgvKegiatan.Location = New Point(260, 100)
        dgvKegiatan.Size = New Size(610, 400)
        dgvKegiatan.ReadOnly = True
        dgvKegiatan.AllowUserToAddRows = False
        dgvKegiatan.AllowUserToDeleteRows = False
        dgvKegiatan.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' With one selectable full row, CurrentRow is the single record that the selection handler
        ' and the pick button read.
        dgvKegiatan.MultiSelect = False
        dgvKegiatan.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(dgvKegiatan)
    End Sub

    ''' <summary>
    ''' The whole table is rebound on every call, and the count comes from its row count. Each
    ''' header rename is guarded by Contains, so a column missing from the returned table is skipped
    ''' rather than throwing.
    ''' </summary>
    Private Sub MuatData()
        Dim tabel As DataTable = Database.GetKegiatanList()
        dgvKegiatan.DataSource = tabel
        lblJumlah.Text = "Jumlah Kegiatan : " & tabel.Rows.Count

        If dgvKegiatan.Columns.Contains("Id") Then dgvKegiatan.Columns("Id").HeaderText = "Id"
        If dgvKegiatan.Columns.Contains("NamaKegiatan") Then dgvKegiatan.Columns("NamaKegiatan").HeaderText = "Kegiatan"
        If dgvKegiatan.Columns.Contains("CallsignStasiun") Then dgvKegiatan.Columns("CallsignStasiun").HeaderText = "Callsign Stasiun"
        If dgvKegiatan.Columns.Contains("CallsignOperator") Then dgvKegiatan.Columns("CallsignOperator").HeaderText = "Callsign Operator"
        If dgvKegiatan.Columns.Contains("GridLocator") Then dgvKegiatan.Columns("GridLocator").HeaderText = "Posisi Grid"
        If dgvKegiatan.Columns.Contains("TanggalDibuat") Then dgvKegiatan.Columns("TanggalDibuat").HeaderText = "Dibuat"

        ' This runs last, so anything the rebinding loaded into the text boxes is cleared and
        ' idSedangDiedit is back to -1. The grid's current row can remain set for the pick button.
        ResetForm()
    End Sub

    Private Sub ResetForm()
        idSedangDiedit = -1
        txtNamaKegiatan.Clear()
        txtCallsignStasiun.Clear()
        txtCallsignOperator.Clear()
        txtGrid.Clear()
    End Sub

    ''' <summary>
    ''' CellClick is handled as well as SelectionChanged, so clicking the row that is already
    ''' current after BATAL loads it again. A DBNull cell turns into an empty string through
    ''' ToString.
    ''' </summary>
    Private Sub dgvKegiatan_SelectionChanged(sender As Object, e As EventArgs) Handles dgvKegiatan.SelectionChanged, dgvKegiatan.CellClick
        If dgvKegiatan.CurrentRow Is Nothing Then Return
        Dim rowTerpilih As DataGridViewRow = dgvKegiatan.CurrentRow
        idSedangDiedit = Convert.ToInt32(rowTerpilih.Cells("Id").Value)
        txtNamaKegiatan.Text = rowTerpilih.Cells("NamaKegiatan").Value.ToString()
        txtCallsignStasiun.Text = rowTerpilih.Cells("CallsignStasiun").Value.ToString()
        txtCallsignOperator.Text = rowTerpilih.Cells("CallsignOperator").Value.ToString()
        txtGrid.Text = rowTerpilih.Cells("GridLocator").Value.ToString()
    End Sub

    Private Sub btnTambah_Click(sender As Object, e As EventArgs) Handles btnTambah.Click
        ' Only the activity name is required. The other three fields may be empty, and every value
        ' is trimmed before the insert.
        If String.IsNullOrWhiteSpace(txtNamaKegiatan.Text) Then
            MessageBox.Show("Nama kegiatan wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Database.InsertKegiatan(txtNamaKegiatan.Text.Trim(), txtCallsignStasiun.Text.Trim(), txtCallsignOperator.Text.Trim(), txtGrid.Text.Trim())
        MuatData()
    End Sub

    Private Sub btnUbah_Click(sender As Object, e As EventArgs) Handles btnUbah.Click
        ' The Id comes from the last row loaded into the text boxes, and the trimmed box contents
        ' replace that record's values.
        If idSedangDiedit = -1 Then
            MessageBox.Show("Pilih kegiatan yang mau diubah dari daftar dulu.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Database.UpdateKegiatan(idSedangDiedit, txtNamaKegiatan.Text.Trim(), txtCallsignStasiun.Text.Trim(), txtCallsignOperator.Text.Trim(), txtGrid.Text.Trim())
        MuatData()
    End Sub

    Private Sub btnHapus_Click(sender As Object, e As EventArgs) Handles btnHapus.Click
        If idSedangDiedit = -1 Then
            MessageBox.Show("Pilih kegiatan yang mau dihapus dari daftar dulu.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Answering No leaves both the database and the loaded fields as they are.
        Dim jawaban As DialogResult = MessageBox.Show("Hapus kegiatan ini beserta seluruh log QSO di dalamnya?", "Konfirmasi", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If jawaban = DialogResult.Yes Then
            Database.DeleteKegiatan(idSedangDiedit)
            MuatData()
        End If
    End Sub

    Private Sub btnBatal_Click(sender As Object, e As EventArgs) Handles btnBatal.Click
        ' Clearing the selection raises SelectionChanged, which reloads the fields from the current
        ' row, so the fields are cleared after it.
        dgvKegiatan.ClearSelection()
        ResetForm()
    End Sub

    Private Sub btnPilihGunakan_Click(sender As Object, e As EventArgs) Handles btnPilihGunakan.Click
        ' This reads CurrentRow, not idSedangDiedit, so a row can still be picked after MuatData
        ' or BATAL has cleared the edit state, as long as the grid has a current row.
        If dgvKegiatan.CurrentRow Is Nothing Then
            MessageBox.Show("Pilih salah satu kegiatan dari daftar dulu.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim rowTerpilih As DataGridViewRow = dgvKegiatan.CurrentRow
        KegiatanTerpilihId = Convert.ToInt32(rowTerpilih.Cells("Id").Value)
        KegiatanTerpilihNama = rowTerpilih.Cells("NamaKegiatan").Value.ToString()
        KegiatanTerpilihCallsignStasiun = rowTerpilih.Cells("CallsignStasiun").Value.ToString()
        KegiatanTerpilihCallsignOperator = rowTerpilih.Cells("CallsignOperator").Value.ToString()
        KegiatanTerpilihGrid = rowTerpilih.Cells("GridLocator").Value.ToString()
        ' Setting DialogResult to OK before Close lets a caller that opened the form with
        ' ShowDialog tell a pick apart from a plain close.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
