''' <summary>
''' Exports a small event log to a temp file in ADIF and Cabrillo formats and checks the text field
''' by field. KegiatanDenganQso resets the database and logs one 20m SSB contact with a serial,
''' which the first ADIF test and the dialog-driven Cabrillo test share. The ADIF tests split the
''' file at the end-of-header marker to check header and records apart, while the Cabrillo tests
''' fill the FrmCabrilloInfo dialog or an InfoCabrillo directly and compare whole lines. Every test
''' writes the same file path, which works because the assembly runs tests one at a time.
''' </summary>
Public Class ExportTests

    Private ReadOnly berkas As String = Path.Combine(Path.GetTempPath(), "loggerqso-ekspor.txt")

    Private Shared Function KegiatanDenganQso() As Integer
        DatabaseBaru()
        Dim id = CInt(Database.InsertKegiatan("Field Day", "YB0ABC", "YB0ABC", "OI33"))
        TambahQso(id, "YC2XYZ", "20m", "SSB", "007")
        Return id
    End Function

    <Fact>
    Public Sub Adif_WritesHeaderThenOneRecordPerContact()
        ExportLog.EksporAdif(KegiatanDenganQso(), "YB0ABC", "OI33", berkas)
        Dim isi = File.ReadAllText(berkas)
        Assert.StartsWith("<ADIF_VER:5>3.1.4 <PROGRAMID:10>LOGGER-QSO ", isi)
        Dim bagian = isi.Split({"<EOH>"}, StringSplitOptions.None)
        ' Exactly one <EOH> gives two parts, the header then the records, and the header may hold
        ' no CALL field.
        Assert.Equal(2, bagian.Length)
        Assert.DoesNotContain("<CALL:", bagian(0))
        ' Each ADIF field is <NAME:length>value: YC2XYZ has 6 characters, and the date loses its
        ' dashes and the time its colons, giving 8 and 6 characters.
        Assert.Contains("<CALL:6>YC2XYZ <QSO_DATE:8>20261215 <TIME_ON:6>140530 <FREQ:6>14.074 <BAND:3>20m <MODE:3>SSB ", bagian(1))
        Assert.Contains("<STATION_CALLSIGN:6>YB0ABC <MY_GRIDSQUARE:4>OI33 <EOR>", bagian(1))
        ' Splitting at <EOR> yields one more piece than there are records, so this asserts exactly
        ' one record.
        Assert.Equal(1, bagian(1).Split({"<EOR>"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub Adif_SerialsGiveStxAndSrxOnlyWhenNumericAndBlankFieldsAreLeftOut()
        DatabaseBaru()
        ' Serial sent "A12" is not numeric, so only STX_STRING is written; "007" gives both
        ' SRX_STRING and SRX with leading zeros dropped, to 7.
        Database.InsertQso(1, "YD1ABC/P", "20M", "14.250", "", "SSB", "", "", "2026-12-15", "0905", "59", "59", "A12", "007", "", "Dédé", "", "")
        ExportLog.EksporAdif(1, "YB0ABC", "", berkas)
        Dim isi = File.ReadAllText(berkas)
        Assert.Contains("<STX_STRING:3>A12 <SRX_STRING:3>007 <SRX:1>7 ", isi)
        Assert.DoesNotContain("<STX:", isi)
        ' Band "20M" is written lower case, the four-digit time 0905 is kept as is, and the
        ' accented name has length 4, counted in characters.
        Assert.Contains("<BAND:3>20m ", isi)
        Assert.Contains("<NAME:4>Dédé ", isi)
        Assert.Contains("<TIME_ON:4>0905 ", isi)
        ' Optional fields left empty produce no tag at all, not a zero-length one.
        For Each kosong In {"<FREQ_RX:", "<PROP_MODE:", "<SAT_NAME:", "<GRIDSQUARE:", "<QTH:", "<COMMENT:", "<MY_GRIDSQUARE:"}
            Assert.DoesNotContain(kosong, isi)
        Next
    End Sub

    <Fact>
    Public Sub Cabrillo_WritesTheHeaderFormAndOneQsoLine()
        Dim id = KegiatanDenganQso()
        Using frm As New FrmCabrilloInfo("Field Day")
            ' The OK button's bottom edge must lie inside the dialog's client area, so it is
            ' reachable at the dialog's own size.
            Assert.InRange(Ambil(Of Button)(frm, "btnOk").Bottom, 0, frm.ClientSize.Height)
            ' The padded operator name comes out trimmed on the NAME line, and the emptied band
            ' category gives an empty CATEGORY-BAND value.
            Ambil(Of TextBox)(frm, "txtNamaOperator").Text = "  Budi  "
            Ambil(Of TextBox)(frm, "txtKota").Text = "Bandung"
            Ambil(Of ComboBox)(frm, "cboKategoriBand").Text = ""
            Ambil(Of ComboBox)(frm, "cboKategoriPower").Text = "LOW-5W"
            Jalankan(frm, "btnOk_Click")
            Assert.Equal(DialogResult.OK, frm.DialogResult)
            ExportLog.EksporCabrillo(id, "YB0ABC", frm.Hasil, berkas)
        End Using
        Dim baris = File.ReadAllLines(berkas)
        Assert.Equal({"START-OF-LOG: 3.0", "CALLSIGN: YB0ABC", "CONTEST: Field Day", "CATEGORY-OPERATOR: SINGLE-OP", "CATEGORY-BAND: ",
                      "CATEGORY-POWER: LOW-5W", "CATEGORY-MODE: SSB", "NAME: Budi", "ADDRESS: ", "ADDRESS-CITY: Bandung",
                      "ADDRESS-STATE-PROVINCE: ", "ADDRESS-COUNTRY: Indonesia",
                      "QSO: 14074 PH 2026-12-15 1405 YB0ABC        59  007    YC2XYZ        57  012",
                      "END-OF-LOG:"}, baris)
    End Sub

    <Fact>
    Public Sub Cabrillo_MapsModesAndConvertsFrequencyAndTime()
        DatabaseBaru()
        ' Five contacts mix modes, frequencies and time formats, and the assertions expect their
        ' QSO lines in reverse order of insertion.
        Database.InsertQso(1, "YB1AAA", "40m", "7.025", "", "CW", "", "", "2026-12-15", "09:05", "599", "599", "", "", "", "", "", "")
        Database.InsertQso(1, "YC2BBB", "20m", "abc", "", "FT8", "", "", "2026-12-15", "23:59:59", "-10", "-12", "", "", "", "", "", "")
        Database.InsertQso(1, "YD3CCC", "2m", "145.500", "", "FM", "", "", "2026-12-15", "00:01", "59", "59", "", "", "", "", "", "")
        Database.InsertQso(1, "YB9DDD", "6m", "50.313", "", "JT65", "", "", "2026-12-15", "12:00", "59", "59", "", "", "", "", "", "")
        Database.InsertQso(1, "YC8EEE", "80m", "3.580", "", "RTTY", "", "", "2026-12-15", "140530", "599", "599", "", "", "", "", "", "")
        ExportLog.EksporCabrillo(1, "YB0ABC", New InfoCabrillo() With {.Klub = "ORARI"}, berkas)
        Dim baris = File.ReadAllLines(berkas)
        Assert.Contains("CLUB: ORARI", baris)
        Dim qso = baris.Where(Function(b) b.StartsWith("QSO:")).ToArray()
        ' RTTY maps to RY, the six-digit time 140530 gives 1405, and 3.580 MHz becomes 3580
        ' right-aligned in five columns.
        Assert.StartsWith("QSO:  3580 RY 2026-12-15 1405 ", qso(0))
        Assert.StartsWith("QSO: 50313 PH 2026-12-15 1200 ", qso(1))
        ' 145500 kHz is wider than five columns and is written in full; JT65 above and FM here
        ' both come out as PH.
        Assert.StartsWith("QSO: 145500 PH 2026-12-15 0001 ", qso(2))
        ' A non-numeric frequency passes through padded, and FT8 maps to DG.
        Assert.StartsWith("QSO:   abc DG 2026-12-15 2359 ", qso(3))
        Assert.StartsWith("QSO:  7025 CW 2026-12-15 0905 ", qso(4))
    End Sub

End Class
