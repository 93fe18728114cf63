''' <summary>
''' Drives the WinForms windows by setting their private controls and calling event handlers by name
''' through the Bantu helpers. The event test walks add, select, change, cancel and pick on
''' FrmKegiatan and reads the chosen event back from its public properties. MainDenganKegiatan gives
''' FrmMain a fresh database with one event and 20m SSB selected, which the contact-logging and
''' live-dupe tests build on. The last test compares the online indicator with the machine's network
''' state, so its expectation is computed rather than fixed.
''' </summary>
Public Class FormTests

    <Fact>
    Public Sub ManageEvents_AddSelectChangeCancelAndPick()
        DatabaseBaru()
        Using frm As New FrmKegiatan()
            frm.Show()
            Ambil(Of TextBox)(frm, "txtNamaKegiatan").Text = "Field Day"
            Ambil(Of TextBox)(frm, "txtCallsignStasiun").Text = "yb0abc"
            Ambil(Of TextBox)(frm, "txtGrid").Text = "oi33"
            ' Adding clears the inputs; the lower-case callsign and grid come back upper case once
            ' the row is selected.
            Jalankan(frm, "btnTambah_Click")
            Dim grid = Ambil(Of DataGridView)(frm, "dgvKegiatan")
            Assert.Equal(1, grid.Rows.Count)
            Assert.Equal("", Ambil(Of TextBox)(frm, "txtNamaKegiatan").Text)

            ' The selection handler is called directly to load the current row into the inputs.
            Jalankan(frm, "dgvKegiatan_SelectionChanged")
            Assert.Equal("Field Day", Ambil(Of TextBox)(frm, "txtNamaKegiatan").Text)
            Assert.Equal("YB0ABC", Ambil(Of TextBox)(frm, "txtCallsignStasiun").Text)
            Ambil(Of TextBox)(frm, "txtNamaKegiatan").Text = "Field Day 2026"
            ' Change writes the edited name back to the stored event.
            Jalankan(frm, "btnUbah_Click")
            Assert.Equal("Field Day 2026", Database.GetKegiatanList().Rows(0)("NamaKegiatan"))

            Jalankan(frm, "dgvKegiatan_SelectionChanged")
            ' Cancel after a selection clears the inputs again.
            Jalankan(frm, "btnBatal_Click")
            Assert.Equal("", Ambil(Of TextBox)(frm, "txtNamaKegiatan").Text)

            ' Picking needs a current cell; it closes with OK and exposes the event's id, name,
            ' station callsign and grid.
            grid.CurrentCell = grid.Rows(0).Cells(0)
            Jalankan(frm, "btnPilihGunakan_Click")
            Assert.Equal(DialogResult.OK, frm.DialogResult)
            Assert.Equal("Field Day 2026", frm.KegiatanTerpilihNama)
            Assert.Equal("YB0ABC", frm.KegiatanTerpilihCallsignStasiun)
            Assert.Equal("OI33", frm.KegiatanTerpilihGrid)
            Assert.Equal(CInt(Database.GetKegiatanList().Rows(0)("Id")), frm.KegiatanTerpilihId)
        End Using
    End Sub

    Private Shared Function MainDenganKegiatan() As FrmMain
        DatabaseBaru()
        Dim frm As New FrmMain()
        ' The event id is written into the private kegiatanId field, and band and mode are preset,
        ' since saving, serials and the dupe check all use event, band and mode.
        Atur(frm, "kegiatanId", CInt(Database.InsertKegiatan("Field Day", "YB0ABC", "YB0ABC", "OI33")))
        Ambil(Of ComboBox)(frm, "cboBand").SelectedItem = "20m"
        Ambil(Of ComboBox)(frm, "cboMode").SelectedItem = "SSB"
        Return frm
    End Function

    <Fact>
    Public Sub LogContact_StoresUtcSerialAndTeachesTheLocalCallbook()
        Using frm = MainDenganKegiatan()
            Ambil(Of TextBox)(frm, "txtFreq").Text = "14.250"
            Ambil(Of TextBox)(frm, "txtCallsignLawan").Text = "YC2XYZ"
            Ambil(Of TextBox)(frm, "txtNamaLawan").Text = "Budi"
            Ambil(Of TextBox)(frm, "txtProvinsiLawan").Text = "Jawa Tengah"
            ' Saving stores the UTC date and serial 001 and, because a name was given, a MANUAL
            ' callbook row; the serial label then shows 002, the grid shows the row and the
            ' callsign box is cleared.
            Jalankan(frm, "btnSimpanQso_Click")

            Dim qso = Database.GetQsoByKegiatan(CInt(Database.GetKegiatanList().Rows(0)("Id")))
            Assert.Equal(1, qso.Rows.Count)
            Assert.Equal("YC2XYZ", qso.Rows(0)("Callsign"))
            Assert.Equal("001", qso.Rows(0)("SerialSent"))
            Assert.Equal(DateTime.UtcNow.ToString("yyyy-MM-dd"), qso.Rows(0)("TanggalUTC"))
            Assert.Equal("MANUAL", Database.GetCallbookLocal("YC2XYZ")("Sumber"))
            Assert.Equal("002", Ambil(Of Label)(frm, "lblSerialTx").Text)
            Assert.Equal(1, CType(Ambil(Of DataGridView)(frm, "dgvLog").DataSource, DataTable).Rows.Count)
            Assert.Equal("", Ambil(Of TextBox)(frm, "txtCallsignLawan").Text)

            ' Without a name the local callbook learns nothing.
            Ambil(Of TextBox)(frm, "txtCallsignLawan").Text = "YB1AAA"
            ' The serial still advances to 003 even though the callbook is left untouched.
            Jalankan(frm, "btnSimpanQso_Click")
            Assert.Null(Database.GetCallbookLocal("YB1AAA"))
            Assert.Equal("003", Ambil(Of Label)(frm, "lblSerialTx").Text)
        End Using
    End Sub

    <Fact>
    Public Sub LiveDupe_WarnsForTheSameCallsignBandAndMode()
        ' The warning updates as soon as callsign, mode or band changes, with no handler called by
        ' hand: the logged YC2XYZ on 20m SSB triggers it, and moving mode or band away clears it.
        Using frm = MainDenganKegiatan()
            TambahQso(CInt(Database.GetKegiatanList().Rows(0)("Id")), "YC2XYZ", "20m", "SSB")
            Dim peringatan = Ambil(Of Label)(frm, "lblDupeWarning")
            Ambil(Of TextBox)(frm, "txtCallsignLawan").Text = "YC2XYZ"
            Assert.Contains("DUPE!", peringatan.Text)
            Ambil(Of ComboBox)(frm, "cboMode").SelectedItem = "CW"
            Assert.Equal("", peringatan.Text)
            Ambil(Of ComboBox)(frm, "cboMode").SelectedItem = "SSB"
            Assert.Contains("DUPE!", peringatan.Text)
            Ambil(Of ComboBox)(frm, "cboBand").SelectedItem = "40m"
            Assert.Equal("", peringatan.Text)
        End Using
    End Sub

    <Fact>
    Public Sub OnlineStatus_FollowsTheNetworkUnlessForcedOffline()
        Using frm As New FrmMain()
            Dim teks = Ambil(Of Label)(frm, "lblTeksOnline")
            Dim titik = Ambil(Of Label)(frm, "lblDotOnline")
            ' Forced offline, the text is fixed and the dot turns gray after a blink tick.
            Ambil(Of CheckBox)(frm, "chkPaksaOffline").Checked = True
            Assert.Equal("Offline (Manual)", teks.Text)
            Jalankan(frm, "tmrBlink_Tick")
            Assert.Equal(Color.Gray, titik.ForeColor)

            Ambil(Of CheckBox)(frm, "chkPaksaOffline").Checked = False
            ' The expectation comes from the same network check at run time, so the assertions
            ' hold whether or not the machine is online.
            Dim online = New Microsoft.VisualBasic.Devices.Network().IsAvailable
            Assert.Equal(If(online, "Online", "Offline"), teks.Text)
            Jalankan(frm, "tmrBlink_Tick")
            Assert.Equal(If(online, Color.LimeGreen, Color.Gray), titik.ForeColor)
        End Using
    End Sub

End Class
