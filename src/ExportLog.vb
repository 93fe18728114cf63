' Writes the contacts of one event to a file in ADIF or Cabrillo text format. Both exporters load
' rows through GetQsoByKegiatan, so contacts come out newest first. Each exporter builds the whole
' file in a StringBuilder and writes it in one call, replacing any existing file at that path.
' Small private converters reshape the stored date, time, frequency, band and mode text into what
' each format expects.
Imports System.Text
Imports System.IO

Module ExportLog

#Region "ADIF Export"

    Public Sub EksporAdif(kegiatanId As Integer, callsignStasiun As String, gridStasiun As String, filePath As String)
        ' The station callsign and grid come from the caller, not from the rows, and are repeated
        ' in every record.
        Dim dt As DataTable = GetQsoByKegiatan(kegiatanId)
        Dim sb As New StringBuilder()

        ' Header ADIF
        sb.Append(TulisTagAdif("ADIF_VER", "3.1.4"))
        sb.Append(TulisTagAdif("PROGRAMID", "LOGGER-QSO"))
        sb.Append(TulisTagAdif("PROGRAMVERSION", "1.0"))
        ' The header timestamp is in UTC, matching the UTC times stored for each contact.
        sb.Append(TulisTagAdif("CREATED_TIMESTAMP", DateTime.UtcNow.ToString("yyyyMMdd HHmmss")))
        ' Everything before <EOH> is header. The records follow, each closed by <EOR>.
        sb.Append(vbCrLf & "<EOH>" & vbCrLf & vbCrLf)

        ' Data QSO
        For Each row As DataRow In dt.Rows
            Dim tgl As String = KonversiTanggalAdif(row("TanggalUTC").ToString())
            Dim wkt As String = KonversiWaktuAdif(row("WaktuUTC").ToString())

            sb.Append(TulisTagAdif("CALL", row("Callsign").ToString()))
            sb.Append(TulisTagAdif("QSO_DATE", tgl))
            sb.Append(TulisTagAdif("TIME_ON", wkt))
            sb.Append(TulisTagAdif("FREQ", row("Freq").ToString()))
            ' Optional fields are skipped when blank. A NULL column gives an empty string from
            ' ToString, so NULL and empty are treated alike. CALL, FREQ, BAND, MODE and both RST
            ' tags are always written, even with zero length.
            If Not String.IsNullOrWhiteSpace(row("FreqRx").ToString()) Then
                sb.Append(TulisTagAdif("FREQ_RX", row("FreqRx").ToString()))
            End If
            sb.Append(TulisTagAdif("BAND", NormalisasiBandAdif(row("Band").ToString())))
            sb.Append(TulisTagAdif("MODE", row("Mode").ToString()))
            If Not String.IsNullOrWhiteSpace(row("PropMode").ToString()) Then
                sb.Append(TulisTagAdif("PROP_MODE", row("PropMode").ToString()))
            End If
            If Not String.IsNullOrWhiteSpace(row("Satellite").ToString()) Then
                sb.Append(TulisTagAdif("SAT_NAME", row("Satellite").ToString()))
            End If
            sb.Append(TulisTagAdif("RST_SENT", row("RSTSent").ToString()))
            sb.Append(TulisTagAdif("RST_RCVD", row("RSTRcvd").ToString()))
            If Not String.IsNullOrWhiteSpace(row("SerialSent").ToString()) Then
                Dim serSent = row("SerialSent").ToString()
                sb.Append(TulisTagAdif("STX_STRING", serSent))
                Dim stxNum As Integer
                ' Serials are written twice: as text that keeps leading zeros and, when numeric,
                ' as a plain integer. For example, '007' gives STX_STRING '007' and STX '7'.
                If Integer.TryParse(serSent, stxNum) Then sb.Append(TulisTagAdif("STX", stxNum.ToString()))
            End If
            If Not String.IsNullOrWhiteSpace(row("SerialRcvd").ToString()) Then
                Dim serRcvd = row("SerialRcvd").ToString()
                sb.Append(TulisTagAdif("SRX_STRING", serRcvd))
                Dim srxNum As Integer
                If Integer.TryParse(serRcvd, srxNum) Then sb.Append(TulisTagAdif("SRX", srxNum.ToString()))
            End If
            If Not String.IsNullOrWhiteSpace(row("Grid").ToString()) Then
                sb.Append(TulisTagAdif("GRIDSQUARE", row("Grid").ToString()))
            End If
            If Not String.IsNullOrWhiteSpace(row("Nama").ToString()) Then
                sb.Append(TulisTagAdif("NAME", row("Nama").ToString()))
            End If
            If Not String.IsNullOrWhiteSpace(row("Provinsi").ToString()) Then
                sb.Append(TulisTagAdif("QTH", row("Provinsi").ToString()))
            End If
            If Not String.IsNullOrWhiteSpace(row("Catatan").ToString()) Then
                sb.Append(TulisTagAdif("COMMENT", row("Catatan").ToString()))
            End If
            sb.Append(TulisTagAdif("STATION_CALLSIGN", callsignStasiun))
            If Not String.IsNullOrWhiteSpace(gridStasiun) Then
                sb.Append(TulisTagAdif("MY_GRIDSQUARE", gridStasiun))
            End If
            sb.Append("<EOR>" & vbCrLf)
        Next

        ' Encoding.UTF8 writes a byte order mark at the start of the file.
        File.WriteAllText(filePath, sb.ToString(), Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Each field becomes '&lt;NAME:length&gt;value ' with a trailing space, so ('BAND', '40m')
    ''' gives '&lt;BAND:3&gt;40m '. The length counts .NET characters, which equals the byte count
    ''' only for ASCII text.
    ''' </summary>
    Private Function TulisTagAdif(namaTag As String, nilai As String) As String
        If nilai Is Nothing Then nilai = ""
        Return "<" & namaTag & ":" & nilai.Length & ">" & nilai & " "
    End Function

    Private Function KonversiTanggalAdif(tanggal As String) As String
        ' Terima format yyyy-MM-dd atau yyyyMMdd, kembalikan yyyyMMdd
        Dim dt As DateTime
        ' TryParse follows the current culture. On failure the hyphens are simply dropped, so
        ' 'yyyy-MM-dd' text still becomes 'yyyyMMdd'.
        If DateTime.TryParse(tanggal, dt) Then Return dt.ToString("yyyyMMdd")
        Return tanggal.Replace("-", "")
    End Function

    ''' <summary>
    ''' No parsing is done: '14:05:30' gives '140530', '14:05' gives '1405', and any other text
    ''' passes through with only its colons removed.
    ''' </summary>
    Private Function KonversiWaktuAdif(waktu As String) As String
        ' Terima HH:mm:ss atau HHmmss, kembalikan HHmmss
        Return waktu.Replace(":", "")
    End Function

    Private Function NormalisasiBandAdif(band As String) As String
        ' ' 40M ' gives '40m'.
        Return band.ToLower().Trim()
    End Function

#End Region

#Region "Cabrillo Export"

    ''' <summary>
    ''' The header fields come from the InfoCabrillo passed in, and CLUB is the only line left out
    ''' when blank.
    ''' </summary>
    Public Sub EksporCabrillo(kegiatanId As Integer, callsignStasiun As String, info As InfoCabrillo, filePath As String)
        Dim dt As DataTable = GetQsoByKegiatan(kegiatanId)
        Dim sb As New StringBuilder()

        ' Header Cabrillo
        sb.AppendLine("START-OF-LOG: 3.0")
        sb.AppendLine("CALLSIGN: " & callsignStasiun)
        sb.AppendLine("CONTEST: " & info.NamaKontes)
        sb.AppendLine("CATEGORY-OPERATOR: " & info.KategoriOperator)
        sb.AppendLine("CATEGORY-BAND: " & info.KategoriBand)
        sb.AppendLine("CATEGORY-POWER: " & info.KategoriPower)
        sb.AppendLine("CATEGORY-MODE: " & info.KategoriMode)
        If Not String.IsNullOrWhiteSpace(info.Klub) Then
            sb.AppendLine("CLUB: " & info.Klub)
        End If
        sb.AppendLine("NAME: " & info.NamaOperator)
        sb.AppendLine("ADDRESS: " & info.Alamat)
        sb.AppendLine("ADDRESS-CITY: " & info.Kota)
        sb.AppendLine("ADDRESS-STATE-PROVINCE: " & info.Provinsi)
        sb.AppendLine("ADDRESS-COUNTRY: " & info.Negara)

        ' QSO lines
        ' Format: QSO: [freq] [mode] [date] [time] [mycall] [rst] [mynbr] [hiscall] [rst] [hisnbr]
        For Each row As DataRow In dt.Rows
            Dim freq As String = KonversiFreqKeKhz(row("Freq").ToString())
            Dim mode As String = KonversiModeCabrillo(row("Mode").ToString())
            Dim tgl As String = KonversiTanggalCabrillo(row("TanggalUTC").ToString())
            Dim wkt As String = KonversiWaktuCabrillo(row("WaktuUTC").ToString())
            Dim serSent As String = If(row("SerialSent") Is DBNull.Value, "", row("SerialSent").ToString())
            Dim serRcvd As String = If(row("SerialRcvd") Is DBNull.Value, "", row("SerialRcvd").ToString())

            ' {0,5} right-aligns the kHz frequency in five columns, and the negative widths
            ' left-align the calls, RST and serial fields, padding them with spaces. For example,
            ' 7.074 MHz becomes ' 7074'. Values longer than their width are not cut, so the later
            ' columns shift.
            Dim line As String = String.Format("QSO: {0,5} {1,2} {2} {3} {4,-13} {5,-3} {6,-6} {7,-13} {8,-3} {9,-6}", _
                                               freq, mode, tgl, wkt, _
                                               callsignStasiun, row("RSTSent").ToString(), serSent, _
                                               row("Callsign").ToString(), row("RSTRcvd").ToString(), serRcvd)
            ' TrimEnd drops the padding left over when the last fields are blank.
            sb.AppendLine(line.TrimEnd())
        Next

        sb.AppendLine("END-OF-LOG:")

        ' Encoding.ASCII replaces any non-ASCII character, such as one in a name or address, with
        ' '?'.
        File.WriteAllText(filePath, sb.ToString(), Encoding.ASCII)
    End Sub

    Private Function KonversiFreqKeKhz(freqMhzText As String) As String
        Dim freqMhz As Double
        ' Invariant culture reads '.' as the decimal point whatever the system setting. MHz times
        ' 1000, rounded, gives kHz, so '14.2' becomes '14200'. Text that does not parse is written
        ' unchanged.
        If Double.TryParse(freqMhzText, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, freqMhz) Then
            Return CInt(Math.Round(freqMhz * 1000)).ToString()
        End If
        Return freqMhzText
    End Function

    Private Function KonversiModeCabrillo(mode As String) As String
        ' The match ignores case, and any mode not listed, including an empty one, is reported as
        ' phone.
        Select Case mode.ToUpper()
            Case "SSB", "AM", "FM" : Return "PH"
            Case "CW" : Return "CW"
            Case "RTTY" : Return "RY"
            Case "FT8", "FT4", "PSK31" : Return "DG"
            Case Else : Return "PH"
        End Select
    End Function

    Private Function KonversiTanggalCabrillo(tanggal As String) As String
        Dim dt As DateTime
        ' Rewrites a parsable date into the dashed yyyy-MM-dd form. Text that does not parse is
        ' written as stored.
        If DateTime.TryParse(tanggal, dt) Then Return dt.ToString("yyyy-MM-dd")
        Return tanggal
    End Function

    Private Function KonversiWaktuCabrillo(waktu As String) As String
        Dim ts As TimeSpan
        ' "14:05" gives "1405", and seconds are dropped. Time without colons is not parsed, as it
        ' would be read as days: "905" gives "0905" and "140530" gives "1405".
        If waktu.Contains(":") AndAlso TimeSpan.TryParse(waktu, ts) Then Return ts.ToString("hhmm")
        Return waktu.Replace(":", "").PadLeft(4, "0"c).Substring(0, 4)
    End Function

#End Region

End Module
