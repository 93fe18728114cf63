Imports System.Data.SQLite

Public Class DatabaseTests

    ''' <summary>
    ''' Reads table names straight from sqlite_master on its own connection, so the check doesn't
    ''' depend on the Database module's queries.
    ''' </summary>
    Private Shared Function Tabel() As List(Of String)
        Dim hasil As New List(Of String)
        Using conn As New SQLiteConnection("Data Source=" & Database.DbPath), cmd As New SQLiteCommand("SELECT name FROM sqlite_master WHERE type='table'", conn)
            conn.Open()
            Using r = cmd.ExecuteReader()
                While r.Read() : hasil.Add(r.GetString(0)) : End While
            End Using
        End Using
        Return hasil
    End Function

    <Fact>
    Public Sub Start_MainWindowCreatesTheDatabaseAndASecondStartIsHarmless()
        If File.Exists(Database.DbPath) Then File.Delete(Database.DbPath)
        ' Creating the main window with no database file must create it; the clock handler is then
        ' run once and its label parsed as a time of day.
        Using frm As New FrmMain()
            Assert.True(File.Exists(Database.DbPath))
            Jalankan(frm, "tmrJamUtc_Tick")
            Dim jam = TimeSpan.Parse(Ambil(Of Label)(frm, "lblJamUtc").Text)
            ' The shown UTC time may lead the current time by up to one second or lag it by up to
            ' five, allowing for the tick and test timing.
            Assert.InRange((DateTime.UtcNow.TimeOfDay - jam).TotalSeconds, -1, 5)
        End Using
        Dim id = Database.InsertKegiatan("Field Day", "yb0abc", "yb0abc", "oi33")
        TambahQso(CInt(id), "YC2XYZ", "20m", "SSB")
        ' A second InitializeDatabase on a populated file must keep the tables and the contact, so
        ' the row count stays at one; Superset lets extra tables exist.
        Database.InitializeDatabase()
        Assert.Superset(New HashSet(Of String) From {"Kegiatan", "QSO", "CallbookLocal"}, New HashSet(Of String)(Tabel()))
        Assert.Equal(1, Database.GetQsoByKegiatan(CInt(id)).Rows.Count)
    End Sub

    <Fact>
    Public Sub Start_OlderQsoTableGetsTheSerialColumns()
        If File.Exists(Database.DbPath) Then File.Delete(Database.DbPath)
        SQLiteConnection.CreateFile(Database.DbPath)
        ' Creates a QSO table in an older layout with no SerialSent or SerialRcvd columns before
        ' InitializeDatabase runs, so the serial assertions below pass only if start-up adds those
        ' columns.
        Using conn As New SQLiteConnection("Data Source=" & Database.DbPath), cmd As New SQLiteCommand("CREATE TABLE QSO (Id INTEGER PRIMARY KEY AUTOINCREMENT,KegiatanId INTEGER NOT NULL,Callsign TEXT NOT NULL,Band TEXT,Freq TEXT,FreqRx TEXT,Mode TEXT,PropMode TEXT,Satellite TEXT,TanggalUTC TEXT,WaktuUTC TEXT,RSTSent TEXT,RSTRcvd TEXT,Grid TEXT,Nama TEXT,Provinsi TEXT,Catatan TEXT)", conn)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
        Database.InitializeDatabase()
        TambahQso(1, "YC2XYZ", "20m", "SSB", "007")
        Dim baris = Database.GetQsoByKegiatan(1).Rows(0)
        Assert.Equal("007", baris("SerialSent"))
        Assert.Equal("012", baris("SerialRcvd"))
    End Sub

    ''' <summary>
    ''' Callsign matching ignores case, but band is compared exactly, so "20M" is not "20m"; mode
    ''' must match too, and only contacts of the same event count.
    ''' </summary>
    <Fact>
    Public Sub DupeRule_CallsignIgnoresCaseButBandAndModeMustMatchWithinTheEvent()
        DatabaseBaru()
        Dim id = CInt(Database.InsertKegiatan("A", "", "", ""))
        Dim lain = CInt(Database.InsertKegiatan("B", "", "", ""))
        TambahQso(id, "yc2xyz", "20m", "SSB")
        Assert.True(Database.IsDupeQso(id, "YC2XYZ", "20m", "SSB"))
        Assert.True(Database.IsDupeQso(id, "yc2xyz", "20m", "SSB"))
        Assert.False(Database.IsDupeQso(id, "YC2XYZ", "20M", "SSB"))
        Assert.False(Database.IsDupeQso(id, "YC2XYZ", "40m", "SSB"))
        Assert.False(Database.IsDupeQso(id, "YC2XYZ", "20m", "CW"))
        Assert.False(Database.IsDupeQso(lain, "YC2XYZ", "20m", "SSB"))
    End Sub

    ''' <summary>
    ''' The next serial is one above the event's highest, padded to three digits: with 001 and 002
    ''' logged it is 003, event B's 007 is ignored, and deleting 001 leaves 002 highest, still
    ''' giving 003.
    ''' </summary>
    <Fact>
    Public Sub NextSerial_FollowsTheEventsHighestSerial()
        DatabaseBaru()
        Dim id = CInt(Database.InsertKegiatan("A", "", "", ""))
        Assert.Equal("001", Database.GetNextSerial(id))
        Dim pertama = TambahQso(id, "YC2XYZ", "20m", "SSB", "001")
        TambahQso(id, "YB1AAA", "20m", "SSB", "002")
        TambahQso(CInt(Database.InsertKegiatan("B", "", "", "")), "YB1AAA", "20m", "SSB", "007")
        Assert.Equal("003", Database.GetNextSerial(id))
        Database.DeleteQso(CInt(pertama))
        Assert.Equal("003", Database.GetNextSerial(id))
    End Sub

    <Fact>
    Public Sub DeleteKegiatan_RemovesItsQsosOnly()
        DatabaseBaru()
        Dim id = CInt(Database.InsertKegiatan("A", "", "", ""))
        Dim lain = CInt(Database.InsertKegiatan("B", "", "", ""))
        TambahQso(id, "YC2XYZ", "20m", "SSB")
        TambahQso(lain, "YC2XYZ", "20m", "SSB")
        ' Deleting an event removes its contacts and leaves the other event and its contact
        ' untouched.
        Database.DeleteKegiatan(id)
        Assert.Equal(0, Database.GetQsoByKegiatan(id).Rows.Count)
        Assert.Equal(1, Database.GetQsoByKegiatan(lain).Rows.Count)
        Assert.Equal(1, Database.GetKegiatanList().Rows.Count)
    End Sub

    ''' <summary>
    ''' Rows are keyed on the upper-cased callsign: a lower-case insert and an upper-case update end
    ''' as one YB1AAA row holding the second call's values, found by a lower-case lookup.
    ''' </summary>
    <Fact>
    Public Sub UpsertCallbookLocal_InsertsThenUpdatesOneUpperCaseRow()
        DatabaseBaru()
        Database.UpsertCallbookLocal("yb1aaa", "Ahmad", "Jabar", "OI33", "", "MANUAL")
        Database.UpsertCallbookLocal("YB1AAA", "Ahmad Fauzi", "Jawa Barat", "", "x", "ONLINE")
        Dim baris = Database.GetCallbookLocal("yb1aaa")
        Assert.Equal("YB1AAA", baris("Callsign"))
        Assert.Equal("Ahmad Fauzi", baris("Nama"))
        Assert.Equal("ONLINE", baris("Sumber"))
        Assert.Null(Database.GetCallbookLocal("YC2XYZ"))
    End Sub

End Class
