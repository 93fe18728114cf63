' Stand-in for the online callbook servers (the primary and backup lookup servers and the sync
' server) that CallbookService calls. It serves one CSV data file on 127.0.0.1 until stopped:
'   GET /aa/proxy.php?callsign=X  ->  {"found": true, "data": {...}} or {"found": false}
'   GET /db/callbook.csv          ->  "CALLSIGN","NAMA","PROVINSI" then one quoted row a callsign
' Usage: mono CallbookServer.exe PORT DATA.csv
' Data file: callsign,nama,provinsi,tingkat,status,masa_berlaku (one row a line, a header first).
Imports System.Web.Script.Serialization

Module Program

    Sub Main(args As String())
        Dim baris As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        For Each b In File.ReadAllLines(args(1)).Skip(1)
            Dim kolom = b.Split(","c)
            If kolom.Length >= 6 Then baris(kolom(0).Trim()) = kolom
        Next

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Callbook stand-in on 127.0.0.1:" & args(0) & " with " & baris.Count & " callsigns from " & args(1))

        Do
            Dim ctx = listener.GetContext()
            Dim jawaban As String
            Dim jenis = "application/json"
            If ctx.Request.Url.AbsolutePath = "/aa/proxy.php" Then
                jawaban = Cari(baris, If(ctx.Request.QueryString("callsign"), "").Trim())
            ElseIf ctx.Request.Url.AbsolutePath = "/db/callbook.csv" Then
                jenis = "text/csv"
                Dim sb As New StringBuilder("""CALLSIGN"",""NAMA"",""PROVINSI""" & vbCrLf)
                For Each k In baris.Values
                    sb.Append("""" & k(0) & """,""" & k(1) & """,""" & k(2) & """" & vbCrLf)
                Next
                jawaban = sb.ToString()
            Else
                ctx.Response.StatusCode = 404
                jawaban = ""
            End If
            Dim isi = Encoding.UTF8.GetBytes(jawaban)
            ctx.Response.ContentType = jenis & "; charset=utf-8"
            ctx.Response.ContentLength64 = isi.Length
            ctx.Response.OutputStream.Write(isi, 0, isi.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Cari(baris As Dictionary(Of String, String()), callsign As String) As String
        Dim hasil As New Dictionary(Of String, Object)
        Dim k As String() = Nothing
        hasil("found") = baris.TryGetValue(callsign, k)
        If k IsNot Nothing Then
            hasil("data") = New Dictionary(Of String, Object) From {
                {"nama", k(1)}, {"provinsi", k(2)}, {"tingkat", k(3)}, {"status", k(4)}, {"masa_berlaku", k(5)}}
        End If
        Return New JavaScriptSerializer().Serialize(hasil)
    End Function

End Module
