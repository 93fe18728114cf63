' Keeps one SQLite file beside the executable that holds events, their logged contacts and a local
' callbook cache, and carries out every read and write the program makes against it.
' InitializeDatabase must run first: it creates the file and the three tables if they are absent
' and adds the serial columns to older QSO tables. Every other method opens its own short-lived
' connection through OpenConn, runs parameterised commands and closes the connection before
' returning, so no connection or transaction is shared between calls. Reads come back as
' disconnected DataTables or a single DataRow. Callsigns are uppercased on every write except the
' bulk sync.
Imports System.Data.SQLite
Imports System.IO

Module Database

    ' Path DB ada di folder yang sama dengan exe
    Public ReadOnly Property DbPath As String
        Get
            ' The folder must be writable, because InitializeDatabase creates the file here on
            ' first run.
            Return Path.Combine(Application.StartupPath, "qsolog.db")
        End Get
    End Property

    Public Sub InitializeDatabase()
        If Not File.Exists(DbPath) Then
            ' CreateFile writes an empty database, and the tables are added below, so a fresh file
            ' and an existing one follow the same path from here on.
            SQLiteConnection.CreateFile(DbPath)
        End If

        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()

            ' All three statements run in one command. IF NOT EXISTS makes calling this on every
            ' start harmless and leaves existing data untouched. CallbookLocal is keyed by
            ' Callsign, so it holds one row per callsign, which both the upsert and the bulk sync
            ' rely on.
            Dim sql As String = "CREATE TABLE IF NOT EXISTS Kegiatan (Id INTEGER PRIMARY KEY AUTOINCREMENT,NamaKegiatan TEXT NOT NULL,CallsignStasiun TEXT,CallsignOperator TEXT,GridLocator TEXT,TanggalDibuat TEXT);" &
                "CREATE TABLE IF NOT EXISTS QSO (Id INTEGER PRIMARY KEY AUTOINCREMENT,KegiatanId INTEGER NOT NULL,Callsign TEXT NOT NULL,Band TEXT,Freq TEXT,FreqRx TEXT,Mode TEXT,PropMode TEXT,Satellite TEXT,TanggalUTC TEXT,WaktuUTC TEXT,RSTSent TEXT,RSTRcvd TEXT,SerialSent TEXT,SerialRcvd TEXT,Grid TEXT,Nama TEXT,Provinsi TEXT,Catatan TEXT,FOREIGN KEY(KegiatanId) REFERENCES Kegiatan(Id));" &
                "CREATE TABLE IF NOT EXISTS CallbookLocal (Callsign TEXT PRIMARY KEY,Nama TEXT,Provinsi TEXT,Grid TEXT,Alamat TEXT,Sumber TEXT,TerakhirUpdate TEXT);"

            Using cmd As New SQLiteCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using

            ' Migrasi kolom serial jika tabel sudah ada sebelumnya tanpa kolom ini
            CobaTambahKolom(conn, "QSO", "SerialSent", "TEXT")
            ' On a new file the CREATE above already includes both columns, so both ALTERs fail
            ' and are ignored. They only take effect on a QSO table made before these columns
            ' existed.
            CobaTambahKolom(conn, "QSO", "SerialRcvd", "TEXT")
        End Using
    End Sub

    ''' <summary>
    ''' Adds a column and swallows any error, so it can run on every start. The names are joined
    ''' into the SQL text because identifiers cannot be bound as parameters, and the callers pass
    ''' fixed literals.
    ''' </summary>
    Private Sub CobaTambahKolom(conn As SQLiteConnection, tabel As String, kolom As String, tipe As String)
        Try
            Using cmd As New SQLiteCommand("ALTER TABLE " & tabel & " ADD COLUMN " & kolom & " " & tipe, conn)
                cmd.ExecuteNonQuery()
            End Using
        Catch
            ' Kolom sudah ada atau tidak bisa ditambahkan — diabaikan
        End Try
    End Sub

    ''' <summary>
    ''' Returns a connection that is already open and owned by the caller. Each caller wraps it in
    ''' Using so it closes when that method ends. The connection string matches the one
    ''' InitializeDatabase uses.
    ''' </summary>
    Private Function OpenConn() As SQLiteConnection
        Dim conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
        conn.Open()
        Return conn
    End Function

    '===============================================================
    ' Kegiatan/Event
    '===============================================================
    Public Function GetKegiatanList() As DataTable
        ' Events are returned newest first, by descending Id. With no events the returned table
        ' has no rows.
        Dim dt As New DataTable
        Using conn = OpenConn()
            Using cmd As New SQLiteCommand("SELECT * FROM Kegiatan ORDER BY Id DESC", conn)
                Using da As New SQLiteDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    Public Function InsertKegiatan(nama As String, callsignStasiun As String, callsignOperator As String, grid As String) As Long
        Using conn = OpenConn()
            ' The INSERT and the SELECT run on the same connection, so last_insert_rowid gives
            ' this row's Id, and ExecuteScalar returns it. callsignStasiun, callsignOperator and
            ' grid must not be Nothing, because ToUpper is called on each of them.
            Dim sql As String = "INSERT INTO Kegiatan (NamaKegiatan, CallsignStasiun, CallsignOperator, GridLocator, TanggalDibuat) VALUES (@nama, @cs, @co, @grid, @tgl); SELECT last_insert_rowid();"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@nama", nama)
                cmd.Parameters.AddWithValue("@cs", callsignStasiun.ToUpper())
                cmd.Parameters.AddWithValue("@co", callsignOperator.ToUpper())
                cmd.Parameters.AddWithValue("@grid", grid.ToUpper())
                ' Creation time is local clock time in a sortable text form, unlike the UTC date
                ' and time stored for each contact.
                cmd.Parameters.AddWithValue("@tgl", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Sub UpdateKegiatan(id As Integer, nama As String, callsignStasiun As String, callsignOperator As String, grid As String)
        Using conn = OpenConn()
            ' Uses the same uppercasing as InsertKegiatan and leaves TanggalDibuat as first
            ' written. An Id that matches no row changes nothing and raises no error.
            Dim sql As String = "UPDATE Kegiatan SET NamaKegiatan=@nama, CallsignStasiun=@cs, CallsignOperator=@co, GridLocator=@grid WHERE Id=@id"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@nama", nama)
                cmd.Parameters.AddWithValue("@cs", callsignStasiun.ToUpper())
                cmd.Parameters.AddWithValue("@co", callsignOperator.ToUpper())
                cmd.Parameters.AddWithValue("@grid", grid.ToUpper())
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub DeleteKegiatan(id As Integer)
        Using conn = OpenConn()
            ' Contacts are removed before their event, so no QSO row is left pointing at a missing
            ' Kegiatan. Both statements share the single @id parameter.
            Using cmd As New SQLiteCommand("DELETE FROM QSO WHERE KegiatanId=@id; DELETE FROM Kegiatan WHERE Id=@id", conn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    '===============================================================
    ' QSO
    '===============================================================
    Public Function GetQsoByKegiatan(kegiatanId As Integer) As DataTable
        Dim dt As New DataTable
        Using conn = OpenConn()
            ' Contacts are returned newest first, and both exporters write them in this order.
            Using cmd As New SQLiteCommand("SELECT * FROM QSO WHERE KegiatanId=@id ORDER BY Id DESC", conn)
                cmd.Parameters.AddWithValue("@id", kegiatanId)
                Using da As New SQLiteDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    Public Function IsDupeQso(kegiatanId As Integer, callsign As String, band As String, mode As String) As Boolean
        Using conn = OpenConn()
            ' Callsign matching ignores case on both sides, while Band and Mode must match exactly
            ' as stored, so '20m' and '20M' count as different bands. Only contacts of the same
            ' event are compared: the same station worked on 40m SSB and then on 40m CW is not a
            ' dupe.
            Dim sql As String = "SELECT COUNT(*) FROM QSO WHERE KegiatanId=@id AND UPPER(Callsign)=@cs AND Band=@band AND Mode=@mode"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@id", kegiatanId)
                cmd.Parameters.AddWithValue("@cs", callsign.ToUpper())
                cmd.Parameters.AddWithValue("@band", band)
                cmd.Parameters.AddWithValue("@mode", mode)
                Dim count As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                Return count > 0
            End Using
        End Using
    End Function

    Public Function GetNextSerial(kegiatanId As Integer) As String
        Using conn = OpenConn()
            ' CAST turns each stored serial into a number, so '009' and '010' compare as 9 and 10
            ' rather than as text, and SQLite casts text without leading digits to 0. COALESCE
            ' covers an event with no contacts, where MAX is NULL, so the first serial is '001'.
            Using cmd As New SQLiteCommand("SELECT COALESCE(MAX(CAST(SerialSent AS INTEGER)), 0) FROM QSO WHERE KegiatanId=@id", conn)
                cmd.Parameters.AddWithValue("@id", kegiatanId)
                Dim serialTertinggi As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                ' The next serial is the highest serial sent plus one, padded to three digits:
                ' after "005" comes "006". From 999 on it gives four digits. Deleting a contact
                ' does not lower it, so a sent number is not given again.
                Return (serialTertinggi + 1).ToString("000")
            End Using
        End Using
    End Function

    Public Function InsertQso(kegiatanId As Integer, callsign As String, band As String, freq As String, freqRx As String, mode As String, propMode As String, satellite As String, tanggalUtc As String, waktuUtc As String, rstSent As String, rstRcvd As String, serialSent As String, serialRcvd As String, grid As String, nama As String, provinsi As String, catatan As String) As Long
        Using conn = OpenConn()
            ' Uses the same last_insert_rowid pattern as InsertKegiatan. Only callsign and grid
            ' are uppercased. Everything else, including the UTC date and time text, is stored as
            ' given and reshaped later by the export converters.
            Dim sql As String = "INSERT INTO QSO (KegiatanId, Callsign, Band, Freq, FreqRx, Mode, PropMode, Satellite, TanggalUTC, WaktuUTC, RSTSent, RSTRcvd, SerialSent, SerialRcvd, Grid, Nama, Provinsi, Catatan) VALUES (@kid, @cs, @band, @freq, @freqrx, @mode, @prop, @sat, @tgl, @waktu, @rsts, @rstr, @sers, @serr, @grid, @nama, @prov, @cat); SELECT last_insert_rowid();"
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@kid", kegiatanId)
                cmd.Parameters.AddWithValue("@cs", callsign.ToUpper())
                cmd.Parameters.AddWithValue("@band", band)
                cmd.Parameters.AddWithValue("@freq", freq)
                cmd.Parameters.AddWithValue("@freqrx", freqRx)
                cmd.Parameters.AddWithValue("@mode", mode)
                cmd.Parameters.AddWithValue("@prop", propMode)
                cmd.Parameters.AddWithValue("@sat", satellite)
                cmd.Parameters.AddWithValue("@tgl", tanggalUtc)
                cmd.Parameters.AddWithValue("@waktu", waktuUtc)
                cmd.Parameters.AddWithValue("@rsts", rstSent)
                cmd.Parameters.AddWithValue("@rstr", rstRcvd)
                cmd.Parameters.AddWithValue("@sers", serialSent)
                cmd.Parameters.AddWithValue("@serr", serialRcvd)
                cmd.Parameters.AddWithValue("@grid", grid.ToUpper())
                cmd.Parameters.AddWithValue("@nama", nama)
                cmd.Parameters.AddWithValue("@prov", provinsi)
                cmd.Parameters.AddWithValue("@cat", catatan)
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Sub DeleteQso(id As Integer)
        Using conn = OpenConn()
            ' Removes one contact by its Id. Other contacts of the event keep their stored
            ' serials.
            Using cmd As New SQLiteCommand("DELETE FROM QSO WHERE Id=@id", conn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    '===============================================================
    ' Callbook Local
    '===============================================================
    Public Function GetCallbookLocal(callsign As String) As DataRow
        Dim dt As New DataTable
        Using conn = OpenConn()
            ' The match is exact on the uppercased callsign, so entries written by the upsert are
            ' found whatever case the caller typed. The returned row stays readable after the
            ' connection closes because the DataTable is disconnected. Nothing means there is no
            ' entry.
            Using cmd As New SQLiteCommand("SELECT * FROM CallbookLocal WHERE Callsign=@cs", conn)
                cmd.Parameters.AddWithValue("@cs", callsign.ToUpper())
                Using da As New SQLiteDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    Public Sub UpsertCallbookLocal(callsign As String, nama As String, provinsi As String, grid As String, alamat As String, sumber As String)
        Using conn = OpenConn()
            ' Cek dulu ada atau tidak
            Dim cekSql As String = "SELECT COUNT(*) FROM CallbookLocal WHERE Callsign=@cs"
            ' Chooses between UPDATE and INSERT. Both statements use the single parameter set
            ' filled below, so they must keep the same parameter names.
            Dim sudahAda As Boolean
            Using cek As New SQLiteCommand(cekSql, conn)
                cek.Parameters.AddWithValue("@cs", callsign.ToUpper())
                sudahAda = Convert.ToInt32(cek.ExecuteScalar()) > 0
            End Using

            Dim sql As String
            If sudahAda Then
                sql = "UPDATE CallbookLocal SET Nama=@nama, Provinsi=@prov, Grid=@grid, Alamat=@alamat, Sumber=@sumber, TerakhirUpdate=@tgl WHERE Callsign=@cs"
            Else
                sql = "INSERT INTO CallbookLocal (Callsign, Nama, Provinsi, Grid, Alamat, Sumber, TerakhirUpdate) VALUES (@cs, @nama, @prov, @grid, @alamat, @sumber, @tgl)"
            End If

            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@cs", callsign.ToUpper())
                cmd.Parameters.AddWithValue("@nama", nama)
                cmd.Parameters.AddWithValue("@prov", provinsi)
                ' Grid is stored as given here, without the uppercasing InsertQso applies.
                cmd.Parameters.AddWithValue("@grid", grid)
                cmd.Parameters.AddWithValue("@alamat", alamat)
                cmd.Parameters.AddWithValue("@sumber", sumber)
                ' TerakhirUpdate is refreshed with local time on every call, whether the row was
                ' inserted or updated.
                cmd.Parameters.AddWithValue("@tgl", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Bulk insert/replace callbook data dari sinkronisasi server.
    ''' Lebih cepat karena pakai transaksi DB.
    ''' </summary>
    Public Function SyncCallbookMassal(daftar As List(Of Tuple(Of String, String, String))) As Integer
        ' Item: (callsign, nama, provinsi)
        Dim jumlah As Integer = 0
        Using conn = OpenConn()
            ' All rows go through one transaction and one command whose parameter values are
            ' swapped for each item, so the data is committed once. If any insert throws, the
            ' transaction is disposed without Commit and none of the items are kept.
            Using trx = conn.BeginTransaction()
                ' INSERT OR REPLACE on the Callsign key overwrites an existing entry whole: its
                ' Grid and Alamat become empty and Sumber becomes SYNC-SERVER, even if an upsert
                ' had filled them. Callsigns are stored exactly as given, with no uppercasing.
                Dim sql As String = "INSERT OR REPLACE INTO CallbookLocal (Callsign, Nama, Provinsi, Grid, Alamat, Sumber, TerakhirUpdate) VALUES (@cs, @nama, @prov, @grid, @alamat, @sumber, @tgl)"
                Using cmd As New SQLiteCommand(sql, conn, trx)
                    Dim pCs = cmd.Parameters.Add("@cs", System.Data.DbType.String)
                    Dim pNama = cmd.Parameters.Add("@nama", System.Data.DbType.String)
                    Dim pProv = cmd.Parameters.Add("@prov", System.Data.DbType.String)
                    Dim pGrid = cmd.Parameters.Add("@grid", System.Data.DbType.String)
                    Dim pAlmt = cmd.Parameters.Add("@alamat", System.Data.DbType.String)
                    Dim pSumber = cmd.Parameters.Add("@sumber", System.Data.DbType.String)
                    Dim pTgl = cmd.Parameters.Add("@tgl", System.Data.DbType.String)
                    ' A single timestamp is used for the whole batch, so every synced row shares
                    ' the same TerakhirUpdate.
                    Dim tgl As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                    For Each item In daftar
                        pCs.Value = item.Item1
                        pNama.Value = item.Item2
                        pProv.Value = item.Item3
                        pGrid.Value = ""
                        pAlmt.Value = ""
                        pSumber.Value = "SYNC-SERVER"
                        pTgl.Value = tgl
                        cmd.ExecuteNonQuery()
                        jumlah += 1
                    Next
                End Using
                trx.Commit()
            End Using
        End Using
        ' The count equals the number of items in the list, because each one is written or the
        ' whole call throws. An empty list commits nothing and returns 0.
        Return jumlah
    End Function

End Module
