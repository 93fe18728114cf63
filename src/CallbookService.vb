Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Ditemukan is False when nothing was found, and then only Callsign is set.
''' </summary>
Public Class CallbookResult
    Public Property Callsign As String
    Public Property Nama As String
    Public Property Provinsi As String
    Public Property Grid As String
    Public Property Alamat As String
    Public Property Tingkat As String       ' Golongan / Kelas
    Public Property StatusIzin As String    ' Aktif, kadaluwarsa, dll
    Public Property MasaBerlaku As String
    Public Property Sumber As String      ' "LOKAL" atau "ONLINE (...)"
    Public Property Ditemukan As Boolean
End Class

''' <summary>
''' Menangani pencarian data callsign, menguji beberapa Domain secara bergiliran jika Domain utama gagal.
''' </summary>
Module CallbookService

    ' Daftar Domain, naik dari yang utama ke cadangan
    Private ReadOnly DomainUtama As String = ConfigurationManager.AppSettings("DomainUtama")
    Private ReadOnly DomainBackup As String = ConfigurationManager.AppSettings("DomainBackup")

    ''' <summary>
    ''' Missing or null JSON values become empty strings.
    ''' </summary>
    Private Function AmanKeString(nilai As Object) As String
        If nilai Is Nothing Then Return ""
        Return nilai.ToString()
    End Function

    ''' <summary>
    ''' Hanya mencari data di database lokal (cepat, 0 detik).
    ''' Digunakan oleh FrmMain saat "Paksa Offline" dicentang.
    ''' </summary>
    Public Function CariCallsignLokalSaja(callsign As String) As CallbookResult
        ' Callsigns are trimmed and upper-cased so lookups and cached rows use the same key. A
        ' Nothing callsign throws here.
        callsign = callsign.Trim().ToUpper()

        Dim lokal = Database.GetCallbookLocal(callsign)
        If lokal IsNot Nothing Then
            Return New CallbookResult With {
                .Callsign = callsign,
                .Nama = lokal("Nama").ToString(),
                .Provinsi = lokal("Provinsi").ToString(),
                .Grid = lokal("Grid").ToString(),
                .Alamat = lokal("Alamat").ToString(),
                .Sumber = "LOKAL",
                .Ditemukan = True
            }
        End If

        Return New CallbookResult With {
            .Callsign = callsign,
            .Ditemukan = False
        }
    End Function

    ''' <summary>
    ''' Mencari lokal dulu. Jika tidak ada, fetch ke internet (bisa 5-30 detik).
    ''' Digunakan oleh FrmMain (tidak offline) dan FrmCallbook.
    ''' </summary>
    Public Function CariCallsign(callsign As String) As CallbookResult
        callsign = callsign.Trim().ToUpper()

        ' 1. Cek Lokal SQLite dulu (sangat cepat ~1ms)
        Dim lokal = Database.GetCallbookLocal(callsign)
        If lokal IsNot Nothing Then
            Return New CallbookResult With {
                .Callsign = callsign,
                .Nama = lokal("Nama").ToString(),
                .Provinsi = lokal("Provinsi").ToString(),
                .Grid = lokal("Grid").ToString(),
                .Alamat = lokal("Alamat").ToString(),
                .Sumber = "LOKAL",
                .Ditemukan = True
            }
        End If

        ' 2. Tidak ada di lokal -> Tembak ke internet
        Dim hasilOnline = CariCallsignOnline(callsign)

        ' 3. Jika ketemu online, simpan ke SQLite biar lain kali cepat
        If hasilOnline.Ditemukan Then
            ' Only online hits are written to the local table. They are stored with the fixed
            ' source "ONLINE" rather than the endpoint label.
            Database.UpsertCallbookLocal(
                hasilOnline.Callsign,
                hasilOnline.Nama,
                hasilOnline.Provinsi,
                hasilOnline.Grid,
                hasilOnline.Alamat,
                "ONLINE"
            )
        End If

        Return hasilOnline
    End Function

    ' ============================================================
    ' FUNGSI INTERNAL: Mencari via internet
    ' ============================================================
    Private Function CariCallsignOnline(callsign As String) As CallbookResult
        ' The backup is asked whenever the primary does not return a hit, whether it answered
        ' "found": false or failed with an error.
        Dim hasilAkhir = AmbilDariEndpoint(DomainUtama & Uri.EscapeDataString(callsign), callsign, "ONLINE (callbook-utama.example)")
        If Not hasilAkhir.Ditemukan Then
            hasilAkhir = AmbilDariEndpoint(DomainBackup & Uri.EscapeDataString(callsign), callsign, "ONLINE (callbook-cadangan.example - backup)")
        End If

        Return hasilAkhir
    End Function

    ''' <summary>
    ''' Fungsi Helper: Melakukan fetch data JSON. Jika gagal, kembalikan Ditemukan = False.
    ''' </summary>
    Private Function AmbilDariEndpoint(urlEndpoint As String, callsign As String, labelSumber As String) As CallbookResult
        Dim hasil As New CallbookResult With {
            .Callsign = callsign,
            .Ditemukan = False
        }

        Try
            ' This sets the TLS protocol for every connection in the process and replaces any
            ' protocols set earlier, so later web requests elsewhere are limited to TLS 1.2.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using webClient As New WebClient()
                webClient.Headers.Add("User-Agent", "Mozilla/5.0 (dalraVia-Compatible Logger)")
                webClient.Headers.Add("Referer", "https://callbook-utama.example/aa/")
                webClient.Encoding = Encoding.UTF8
                Dim responJson As String = webClient.DownloadString(urlEndpoint)

                Dim serializer = New JavaScriptSerializer()
                Dim dataHasil = serializer.Deserialize(Of Dictionary(Of String, Object))(responJson)

                ' If "found" is a value Convert.ToBoolean cannot read, or "data" is not a JSON
                ' object, the exception is caught below and the result counts as not found.
                If dataHasil IsNot Nothing AndAlso dataHasil.ContainsKey("found") AndAlso Convert.ToBoolean(dataHasil("found")) Then
                    If dataHasil.ContainsKey("data") Then
                        Dim info = CType(dataHasil("data"), Dictionary(Of String, Object))
                        hasil.Nama = If(info.ContainsKey("nama"), AmanKeString(info("nama")), "")
                        hasil.Provinsi = If(info.ContainsKey("provinsi"), AmanKeString(info("provinsi")), "")
                        hasil.Tingkat = If(info.ContainsKey("tingkat"), AmanKeString(info("tingkat")), "")
                        hasil.StatusIzin = If(info.ContainsKey("status"), AmanKeString(info("status")), "")
                        hasil.MasaBerlaku = If(info.ContainsKey("masa_berlaku"), AmanKeString(info("masa_berlaku")), "")

                        hasil.Grid = ""
                        ' The service returns no grid or address. Grid stays empty, and Alamat
                        ' holds a summary of grade, status and expiry, which is what gets cached
                        ' locally.
                        hasil.Alamat = $"Tingkat: {hasil.Tingkat} | Status: {hasil.StatusIzin} | Berlaku s/d: {hasil.MasaBerlaku}"
                        hasil.Sumber = labelSumber
                        hasil.Ditemukan = True
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Jika error koneksi, parse, dll, kita anggap endpoint ini gagal
            hasil.Ditemukan = False
        End Try

        Return hasil
    End Function
    ''' <summary>
    ''' Mengunduh callbook.csv dari server dan memasukkan ke database lokal.
    ''' Mengembalikan jumlah baris yang berhasil disinkronkan.
    ''' </summary>
    Public Function SinkronCallbookDariServer() As Integer
        ' There is no Try here, so download errors reach the caller, unlike the lookups, which
        ' swallow them.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim isiCsv As String
        Using webClient As New WebClient()
            webClient.Headers.Add("User-Agent", "Mozilla/5.0 (dalraVia-Compatible Logger)")
            webClient.Encoding = Encoding.UTF8
            isiCsv = webClient.DownloadString(ConfigurationManager.AppSettings("UrlSinkron"))
        End Using

        Dim quote As String = ChrW(34)
        Dim pemisah As String = quote & "," & quote

        ' Both CRLF and bare LF line endings are handled, and blank lines are dropped.
        Dim baris = isiCsv.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim daftar As New List(Of Tuple(Of String, String, String))

        For Each b In baris
            Dim s = b.Trim()
            If s.Length = 0 Then Continue For
            ' The outer quotes are stripped, then fields are split on quote-comma-quote. For
            ' example, "YB0ABC","Budi","Jawa Barat" becomes YB0ABC, Budi, Jawa Barat.
            If s.StartsWith(quote) Then s = s.Substring(1)
            If s.EndsWith(quote) Then s = s.Substring(0, s.Length - 1)

            Dim kolom = s.Split(New String() {pemisah}, StringSplitOptions.None)
            ' A line without quote-comma-quote yields one field and is skipped.
            If kolom.Length >= 2 Then
                Dim cs = kolom(0).Trim().ToUpper()
                ' The header row and empty callsigns are dropped.
                If cs = "CALLSIGN" OrElse cs.Length = 0 Then Continue For
                Dim nama = kolom(1).Trim()
                ' The province column is optional; a two-field line gets an empty province.
                Dim provinsi = If(kolom.Length >= 3, kolom(2).Trim(), "")
                daftar.Add(New Tuple(Of String, String, String)(cs, nama, provinsi))
            End If
        Next

        Return Database.SyncCallbookMassal(daftar)
    End Function
End Module
