''' <summary>
''' These tests call the callbook stand-in servers that tests/run starts: the primary on 18081
''' (App.config) holds YB1AAA, YC2BBB, YD3CCC and YB9DDD; the backup on 18082 also holds YC8EEE.
''' </summary>
Public Class CallbookTests

    ''' <summary>
    ''' Drives the log window's lookup by calling its Leave and debounce-tick handlers directly by
    ''' name, so no real focus change or timer is needed; each assertion reads what the handler left
    ''' in the form's fields and status label.
    ''' </summary>
    <Fact>
    Public Sub LogWindowLookup_FillsNameAndProvinceAndWarnsOnAnInactiveLicence()
        ' A fresh qsolog.db empties the local callbook, so the first lookups here must go online
        ' instead of being answered from rows cached by earlier tests.
        DatabaseBaru()
        Using frm As New FrmMain()
            Dim callsign = Ambil(Of TextBox)(frm, "txtCallsignLawan")
            Dim grid = Ambil(Of TextBox)(frm, "txtGridLawan")
            Dim status = Ambil(Of Label)(frm, "lblStatusCallbook")
            callsign.Text = "YC2BBB"
            ' The grid is typed before the lookup, and the assertion below shows an online hit
            ' keeps a grid the user entered.
            grid.Text = "OI52"
            Jalankan(frm, "txtCallsignLawan_Leave")
            Assert.Equal("Siti Rahma", Ambil(Of TextBox)(frm, "txtNamaLawan").Text)
            Assert.Equal("Jawa Tengah", Ambil(Of TextBox)(frm, "txtProvinsiLawan").Text)
            Assert.Equal("OI52", grid.Text)
            Assert.Equal("Ditemukan (ONLINE (callbook-utama.example)) - Siaga", status.Text)

            callsign.Text = "YD3CCC"
            ' The debounce tick runs the same lookup as leaving the field; YD3CCC's licence status
            ' turns the label dark orange with a warning.
            Jalankan(frm, "tmrDebounceCallsign_Tick")
            Assert.Equal(Color.DarkOrange, status.ForeColor)
            Assert.Contains("PERHATIAN: status izin KADALUWARSA", status.Text)

            ' Forced offline, only the local cache is searched: YB9DDD was never fetched into this
            ' fresh database, so it misses and clears name and province but not the typed grid,
            ' while YC2BBB, cached by the earlier online hit, is found locally.
            Ambil(Of CheckBox)(frm, "chkPaksaOffline").Checked = True
            callsign.Text = "YB9DDD"
            Jalankan(frm, "txtCallsignLawan_Leave")
            Assert.StartsWith("Callsign tidak ditemukan", status.Text)
            For Each isian In {"txtNamaLawan", "txtProvinsiLawan"}
                Assert.Equal("", Ambil(Of TextBox)(frm, isian).Text)
            Next
            Assert.Equal("OI52", grid.Text)
            callsign.Text = "YC2BBB"
            Jalankan(frm, "txtCallsignLawan_Leave")
            Assert.Equal("Ditemukan (LOKAL)", status.Text)

            ' A grid filled in from the local callbook belongs to that callsign, so the next miss clears it.
            Database.UpsertCallbookLocal("YC8EEE", "Rudi", "", "OJ11", "", "MANUAL")
            ' Clearing first means any grid shown next can only have come from the local row for
            ' YC8EEE.
            grid.Clear()
            callsign.Text = "YC8EEE"
            Jalankan(frm, "txtCallsignLawan_Leave")
            Assert.Equal("OJ11", grid.Text)
            callsign.Text = "ZZ9ZZZ"
            ' ZZ9ZZZ is unknown everywhere, and this miss wipes the grid that came from the cache,
            ' unlike the typed grid above, which survived a miss.
            Jalankan(frm, "txtCallsignLawan_Leave")
            Assert.Equal("", grid.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Lookup_PrimaryThenBackupThenCachedAsOnline()
        DatabaseBaru()
        ' Spaces and lower case are normalised: " yb1aaa " comes back as YB1AAA from the primary
        ' server.
        Dim utama = CallbookService.CariCallsign(" yb1aaa ")
        Assert.True(utama.Ditemukan)
        Assert.Equal("YB1AAA", utama.Callsign)
        Assert.Equal("ONLINE (callbook-utama.example)", utama.Sumber)
        ' Licence level, status and expiry from the server are packed into the Alamat field as one
        ' pipe-separated line.
        Assert.Equal("Tingkat: Penegak | Status: AKTIF | Berlaku s/d: 2028-05-31", utama.Alamat)

        ' Checking the local-only lookup first proves the backup hit below came from the network
        ' and then wrote the cache.
        Assert.False(CallbookService.CariCallsignLokalSaja("YC8EEE").Ditemukan)
        Dim cadangan = CallbookService.CariCallsign("YC8EEE")
        Assert.Equal("ONLINE (callbook-cadangan.example - backup)", cadangan.Sumber)
        Assert.Equal("Rudi Hartono", cadangan.Nama)
        ' The backup hit is cached with source ONLINE, so the repeat query reports LOCAL, and the
        ' local-only lookup finds it even in lower case.
        Assert.Equal("ONLINE", Database.GetCallbookLocal("YC8EEE")("Sumber"))
        Assert.Equal("LOKAL", CallbookService.CariCallsign("YC8EEE").Sumber)
        Assert.Equal("Sulawesi Utara", CallbookService.CariCallsignLokalSaja("yc8eee").Provinsi)

        ' A miss on both servers leaves no cache row behind.
        Assert.False(CallbookService.CariCallsign("ZZ9ZZZ").Ditemukan)
        Assert.Null(Database.GetCallbookLocal("ZZ9ZZZ"))
    End Sub

    <Fact>
    Public Sub CallbookWindow_SearchShowsSourceOnlineThenLocal()
        DatabaseBaru()
        Using frm As New FrmCallbook()
            Dim cari = Ambil(Of TextBox)(frm, "txtCari")
            cari.Text = "YC8EEE"
            ' The first tick fetches YC8EEE from the backup server and caches it; the second
            ' identical tick is then answered locally, as the source label shows.
            Jalankan(frm, "tmrDebounce_Tick")
            Assert.Equal("Ditemukan", Ambil(Of Label)(frm, "lblStatus").Text)
            Assert.Equal("Rudi Hartono", Ambil(Of Label)(frm, "lblNamaHasil").Text)
            ' The backup's row has no grid, so the grid label shows a placeholder.
            Assert.Equal("(tidak tersedia)", Ambil(Of Label)(frm, "lblGridHasil").Text)
            Assert.Equal("Siaga", Ambil(Of Label)(frm, "lblTingkatHasil").Text)
            Assert.Equal("2027-08-31", Ambil(Of Label)(frm, "lblMasaBerlakuHasil").Text)
            Assert.Equal("ONLINE (callbook-cadangan.example - backup)", Ambil(Of Label)(frm, "lblSumberHasil").Text)

            Jalankan(frm, "tmrDebounce_Tick")
            Assert.Equal("LOKAL", Ambil(Of Label)(frm, "lblSumberHasil").Text)

            cari.Text = "ZZ9ZZZ"
            Jalankan(frm, "tmrDebounce_Tick")
            ' A miss clears the result labels as well as setting the status.
            Assert.Equal("Tidak ditemukan", Ambil(Of Label)(frm, "lblStatus").Text)
            Assert.Equal("", Ambil(Of Label)(frm, "lblNamaHasil").Text)
        End Using
    End Sub

    <Fact>
    Public Sub CallbookSync_StoresEveryServerRowButTheHeader()
        DatabaseBaru()
        Using frm As New FrmCallbook()
            Jalankan(frm, "btnSyncServer_Click")
            Assert.Equal("Berhasil! 4 callsign tersinkron ke database lokal.", Ambil(Of Label)(frm, "lblSyncStatus").Text)
        End Using
        Dim baris = Database.GetCallbookLocal("YD3CCC")
        Assert.Equal("Joko Susilo", baris("Nama"))
        Assert.Equal("Jawa Timur", baris("Provinsi"))
        Assert.Equal("SYNC-SERVER", baris("Sumber"))
        ' The header's CALLSIGN column title must not be stored as a callsign.
        Assert.Null(Database.GetCallbookLocal("CALLSIGN"))
    End Sub

End Class
