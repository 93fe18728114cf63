' Renders a 1400×900 QSL card bitmap for one contact, saves it as JPEG, and writes a static
' search-and-download web page for a folder of cards. Gambar is the entry point: it asks
' AmbilLatar whether a qsl_latar image sits beside the executable and draws either the
' photo-background layout or the default plank layout. The plank layout tiles the wood texture
' built in code and places the logo found by AmbilLogoQsl. Both layouts share GambarTabel and the
' shrink-to-fit text helpers. Loaded images stay in module-level caches for the life of the
' process, and ResetLatar clears the background one. NamaFile supplies the image names that
' TulisHalamanWeb writes into data.js, so the page's links work only if the JPEGs are saved under
' those names in the page's folder.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Membuat gambar QSL Card bergaya kayu.
''' Dua mode latar:
'''   1. Memakai gambar kustom: letakkan satu file bernama
'''      qsl_latar.jpg (atau .png / .jpeg) di folder yang sama dengan
'''      aplikasi (biasanya .\bin\Debug\ atau .\bin\Release\).
'''      QSLCard otomatis memakainya; kalau tidak ada, dipakai
'''      latar bawaan berupa serat kayu.
'''   2. Bawaan: latar serat kayu / plank.
''' Logo dipakai di sudut kiri atas kartu
''' (file orari.png/jpg/gif/bmp/ico di folder aplikasi).
''' </summary>
Public Module QslCard

    ' Ukuran kartu (rasio landscape QRZ-like)
    Public Const LEBAR As Integer = 1400
    ''' <summary>
    ''' Card size in pixels. Both layouts mix these values with fixed pixel offsets tuned for
    ''' 1400×900, so changing the size means revisiting every coordinate in GambarBawaan and
    ''' GambarDenganLatar.
    ''' </summary>
    Public Const TINGGI As Integer = 900

    ' Palet tema kayu
    Public ReadOnly WarnaTua As Color = Color.FromArgb(78, 46, 22)
    ''' <summary>
    ''' Cream fill for the default-mode panel. WarnaTua above is shared by card frames, text, table
    ''' headers and the button styling in GayaTombol.
    ''' </summary>
    Public ReadOnly WarnaPanel As Color = Color.FromArgb(250, 243, 230)

    ' Cache aset
    Private kayuCache As Image = Nothing
    ''' <summary>
    ''' Holds the decoded logo, or Nothing when no logo file could be loaded.
    ''' </summary>
    Private logoCache As Image = Nothing
    ''' <summary>
    ''' Needed because logoCache is Nothing both before the search and after a failed one. This flag
    ''' makes the directory search run at most once per process.
    ''' </summary>
    Private logoSudahDicari As Boolean = False
    ''' <summary>
    ''' latarCache is the decoded background image, and latarCachePath is the path it came from.
    ''' AmbilLatar compares that path with the current one to decide whether to reload.
    ''' </summary>
    Private latarCache As Image = Nothing
    Private latarCachePath As String = Nothing

    ' ===================================================================
    ' 1. Aset: latar kayu
    ' ===================================================================

    ''' <summary>
    ''' Membuat / mengambil tekstur kayu berupa serat melengkung.
    ''' </summary>
    Public Function GambarKayu() As Image
        ' Built lazily on first use and then reused. Every caller gets the same Image instance, so
        ' callers must not dispose it.
        If kayuCache Is Nothing Then
            kayuCache = BuatSeratKayu(512, 512)
        End If
        Return kayuCache
    End Function

    ''' <summary>
    ''' Membuat bitmap serat kayu: gradien panel kayu + banyak garis
    ''' sinusoidal (serat) acak.
    ''' </summary>
    Private Function BuatSeratKayu(lebar As Integer, tinggi As Integer) As Bitmap
        ' The generated tile is 512×512 when called from GambarKayu. The fixed seed makes every
        ' run produce the same fibre layout.
        Dim b As New Bitmap(lebar, tinggi)
        Dim rnd As New Random(718)   ' seed tetap agar konsisten antar-jalan

        Using g As Graphics = Graphics.FromImage(b)
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' ----- gradien dasar panel kayu
            Dim area As New Rectangle(0, 0, lebar, tinggi)
            ' The gradient runs vertically at 90 degrees, from a lighter brown at the top to a
            ' darker one at the bottom, as the base colour under the fibres.
            Using br As New LinearGradientBrush(area, Color.FromArgb(158, 104, 56), Color.FromArgb(136, 86, 44), 90.0F)
                g.FillRectangle(br, 0, 0, lebar, tinggi)
            End Using

            ' ----- serat sinusoidal (dengan tiling vertikal
            '       agar mulus bersambung)
            For i As Integer = 0 To 140
                ' The loop draws 141 fibres (0 To 140). Each fibre has a random baseline across
                ' the full height, an amplitude of 2–8 px and a random phase. Two of the three
                ' outcomes of rnd.Next(3) make a fibre dark, and alpha falls between 30 and 89.
                Dim startY As Single = CSng(rnd.NextDouble() * tinggi)
                Dim amplitudo As Single = CSng(2 + rnd.NextDouble() * 6)
                Dim fase As Double = rnd.NextDouble() * Math.PI * 2
                Dim gelap As Boolean = rnd.Next(3) > 0      ' 2/3 serat gelap
                Dim alpha As Integer = rnd.Next(30, 90)
                Dim warna As Color
                If gelap Then
                    warna = Color.FromArgb(alpha, 70, 40, 15)
                Else
                    ' Light fibres get half the alpha of dark ones, so highlights stay fainter
                    ' than the grain.
                    warna = Color.FromArgb(alpha \ 2, 220, 170, 110)
                End If
                Using pen As New Pen(warna, CSng(0.6 + rnd.NextDouble() * 1.8))
                    Dim titik As New List(Of PointF)()
                    ' The sine period equals the tile width, so the curve has the same y at x=0
                    ' and x=lebar and the tile repeats seamlessly left to right. Stepping by 8
                    ' gives 65 points for a 512 px tile.
                    For x As Integer = 0 To lebar Step 8
                        Dim y As Single = startY + amplitudo * CSng(Math.Sin(x * 2 * Math.PI / lebar + fase))
                        titik.Add(New PointF(x, y))
                    Next
                    g.DrawCurve(pen, titik.ToArray())
                    ' tiling atas/bawah biar mulus
                    g.TranslateTransform(0, tinggi)
                    g.DrawCurve(pen, titik.ToArray())
                    g.TranslateTransform(0, -2 * tinggi)
                    g.DrawCurve(pen, titik.ToArray())
                    ' Clears the accumulated translation so the next fibre starts untransformed.
                    g.ResetTransform()
                End Using
            Next

            ' ----- sambungan papan (garis horizontal tipis gelap)
            Using sambung As New Pen(Color.FromArgb(90, 50, 28, 10), 2.0F)
                ' Plank seams are drawn every 128 px, which gives four boards per 512 px tile.
                ' They stay aligned when the TextureBrush repeats the tile.
                For y As Integer = 0 To tinggi Step 128
                    g.DrawLine(sambung, 0, y, lebar, y)
                Next
            End Using
        End Using
        Return b
    End Function

    ' ===================================================================
    ' 2. Aset: logo QSL
    ' ===================================================================

    ''' <summary>
    ''' Mencari file logo QSL di folder aplikasi dan hingga tiga
    ''' folder induknya.
    ''' </summary>
    Public Function AmbilLogoQsl() As Image
        ' Returns the cached result, which may be Nothing, on every call after the first.
        If logoSudahDicari Then Return logoCache
        ' The flag is set before searching, so a failed search is not retried later in the
        ' process.
        logoSudahDicari = True

        Dim kandidat() As String = {"orari.png", "orari.png.png",
                                    "orari.jpg", "orari.gif",
                                    "orari.bmp", "orari.ico"}
        Dim dir As String = Application.StartupPath

        ' Covers the startup folder plus up to three parents (naik 0..3), stopping early at a
        ' filesystem root. Within each folder, the first loadable candidate in array order wins.
        For naik As Integer = 0 To 3
            If String.IsNullOrEmpty(dir) Then Exit For
            For Each calon As String In kandidat
                Dim p As String = Path.Combine(dir, calon)
                If File.Exists(p) Then
                    Try
                        ' The image is copied into a new Bitmap so the source disposed by Using is
                        ' not kept open. Image.FromFile keeps the file locked while that image
                        ' lives.
                        Using raw As Image = Image.FromFile(p)
                            logoCache = New Bitmap(raw)
                        End Using
                        Return logoCache
                    Catch
                        ' A file that exists but fails to decode is skipped, and the next
                        ' candidate name is tried.
                        Continue For
                    End Try
                End If
            Next
            ' GetParent returns Nothing at a root, which ends the climb.
            Dim naikDir As DirectoryInfo = Directory.GetParent(dir)
            If naikDir Is Nothing Then Exit For
            dir = naikDir.FullName
        Next

        Return Nothing   ' logo tidak ditemukan
    End Function

    ' ===================================================================
    ' 3. Tombol bergaya kayu (untuk form lain)
    ' ===================================================================

    ''' <summary>
    ''' Memberi gaya kayu pada sebuah tombol. utama=True memakai warna
    ''' tua, False memakai warna krem.
    ''' </summary>
    Public Sub GayaTombol(b As Button, utama As Boolean)
        ' Gives the button a flat look with a 1 px dark border and hand cursor. utama selects the
        ' dark-fill/white-text scheme or the cream/dark-text scheme, each with a lighter hover
        ' colour.
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = WarnaTua
        b.FlatAppearance.BorderSize = 1
        b.Cursor = Cursors.Hand
        If utama Then
            b.BackColor = Color.FromArgb(128, 79, 36)
            b.ForeColor = Color.White
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(160, 102, 48)
        Else
            b.BackColor = Color.FromArgb(236, 214, 178)
            b.ForeColor = WarnaTua
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(222, 192, 146)
        End If
    End Sub

    ' ===================================================================
    ' Latar kustom (gambar latar)
    ' ===================================================================

    ''' <summary>
    ''' File latar kustom jika ada di folder aplikasi, else "".
    ''' </summary>
    Public Function PathLatar() As String
        ' Looks only in the startup folder, checking .jpg, .png and .jpeg in that order. It
        ' returns the first existing path, or "" when none exists.
        Dim kandidat() As String = {"qsl_latar.jpg", "qsl_latar.png",
                                    "qsl_latar.jpeg"}
        For Each calon As String In kandidat
            Dim p As String = Path.Combine(Application.StartupPath, calon)
            If File.Exists(p) Then Return p
        Next
        Return ""
    End Function

    Private Function AmbilLatar() As Image
        Dim path As String = PathLatar()
        ' PathLatar is re-evaluated on every render, but the file is reloaded only when the path
        ' changes. A file replaced under the same name keeps the old cached image until ResetLatar
        ' runs. In VB, Nothing and "" compare equal, so with no file present this block does
        ' nothing.
        If path <> latarCachePath Then
            latarCachePath = path
            latarCache = Nothing
            If path <> "" Then
                Try
                    ' Copied into a fresh Bitmap so the file is not held open.
                    Using raw As Image = Image.FromFile(path)
                        latarCache = New Bitmap(raw)
                    End Using
                Catch
                    ' A failed load leaves latarCachePath set, so the same path is not retried
                    ' until the path changes or ResetLatar is called. Gambar then falls back to
                    ' the default layout.
                    latarCache = Nothing
                End Try
            End If
        End If
        Return latarCache
    End Function

    ''' <summary>
    ''' Memaksa QslCard membaca ulang file latar (setelah kustomisasi
    ''' dimatikan/ganti file).
    ''' </summary>
    Public Sub ResetLatar()
        ' Setting the path to Nothing makes the next AmbilLatar treat any found file as new and
        ' reload it.
        latarCachePath = Nothing
        latarCache = Nothing
    End Sub

    ' ===================================================================
    ' 4. Menggambar QSL Card
    ' ===================================================================

    ''' <summary>
    ''' Membuat gambar QSL Card landscape untuk satu QSO.
    ''' </summary>
    Public Function Gambar(d As DataQsl) As Bitmap
        ' The returned bitmap belongs to the caller. Only the Graphics object is disposed here.
        Dim b As New Bitmap(LEBAR, TINGGI)
        Using g As Graphics = Graphics.FromImage(b)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
            g.InterpolationMode = InterpolationMode.HighQualityBicubic

            ' Mode latar kustom: pakai gambar latar jika ada
            Dim latar As Image = AmbilLatar()
            ' The layout is chosen per call, so adding or removing qsl_latar.* switches mode on
            ' the next card without restarting.
            If latar IsNot Nothing Then
                GambarDenganLatar(g, d, latar)
            Else
                ' Mode bawaan serat kayu (plank)
                GambarBawaan(g, d)
            End If
        End Using
        Return b
    End Function

    ' ----- Mode bawaan: panel kayu plank -----
    Private Sub GambarBawaan(g As Graphics, d As DataQsl)
        ' Latar serat kayu (tiling penuh)
        Dim tua As Color = WarnaTua
        Dim kuning As Color = Color.FromArgb(241, 196, 15)  ' emas aksen
        ' TextureBrush repeats the 512×512 wood tile across the whole 1400×900 card.
        Using kayu As New TextureBrush(GambarKayu())
            g.FillRectangle(kayu, 0, 0, LEBAR, TINGGI)
        End Using

        ' Panel utama berbingkai tebal tua
        Dim panel As New Rectangle(30, 30, LEBAR - 60, TINGGI - 60)
        ' The panel spans (30,30) to (1370,870), leaving a 30 px wood border on each side.
        Using bg As New SolidBrush(WarnaPanel)
            g.FillRectangle(bg, panel)
        End Using
        Using bingkai As New Pen(tua, 4)
            g.DrawRectangle(bingkai, panel)
        End Using

        ' --- Header tua di bagian atas panel (tinggi 250) ---
        Dim tinggiHeader As Integer = 250
        ' The header covers y 30–280 across the panel. Its bottom edge anchors the gold rule and
        ' everything below it.
        Dim header As New Rectangle(panel.X, panel.Y, panel.Width, tinggiHeader)
        Using hiasan As New SolidBrush(tua)
            g.FillRectangle(hiasan, header)
        End Using
        ' Garis emas tebal di bawah header
        Using garis As New Pen(kuning, 6)
            g.DrawLine(garis, header.Left, header.Bottom, header.Right, header.Bottom)
        End Using

        ' --- Logo (kiri atas) ---
        Dim xLogo As Integer = header.X + 40
        Dim logo As Image = AmbilLogoQsl()
        If logo IsNot Nothing Then
            ' The logo is scaled into a 180×180 square at (65,65). The text column then shifts
            ' from x=70 to x=275 so it clears the logo.
            g.DrawImage(logo, New Rectangle(header.X + 35, header.Y + 35, 180, 180))
            xLogo = header.X + 245
        End If

        ' --- Callsign stasiun besar dengan bayangan, di sebelah kanan logo ---
        Using f As New Font("Arial Black", 96, FontStyle.Bold, GraphicsUnit.Pixel)
            ' The callsign is not shrink-fitted. A long callsign can run into the watermark on the
            ' right.
            TulisDenganBayangan(g, d.StasiunCall, f, Color.White, xLogo, header.Y + 22)
        End Using

        ' --- Judul kegiatan (kuning emas, di bawah callsign) ---
        Using fJudul As New Font("Segoe UI", 34, FontStyle.Bold, GraphicsUnit.Pixel)
            ' The width subtracts 230 px to leave room for the right-hand watermark. With a logo,
            ' this is 1370−275−230 = 865 px, and TulisPas shrinks the title to fit.
            TulisPas(g, d.Kegiatan, fJudul, kuning, New RectangleF(xLogo + 4, header.Y + 150, header.Right - xLogo - 230, 50))
        End Using
        Using fOp As New Font("Segoe UI", 26, FontStyle.Regular, GraphicsUnit.Pixel)
            ' The grid part is appended only when Grid is non-empty, giving for example "Op: X   ·
            ' Grid: Y".
            Dim sOp As String = $"Op: {d.OpCall}" & If(d.Grid <> "", $"   ·   Grid: {d.Grid}", "")
            g.DrawString(sOp, fOp, New SolidBrush(Color.FromArgb(245, 225, 190)), xLogo + 4, header.Y + 198)
        End Using

        ' --- Watermark QSL di kanan header ---
        Using fWm As New Font("Georgia", 90, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Pixel)
            ' The "QSL" text is measured so it can be right-aligned 30 px from the header edge. It
            ' is drawn in white at alpha 70 so it reads as a faint watermark.
            Dim ukur As SizeF = g.MeasureString("QSL", fWm)
            g.DrawString("QSL", fWm, New SolidBrush(Color.FromArgb(70, 255, 255, 255)), header.Right - ukur.Width - 30, header.Y + 60)
        End Using

        ' --- Label "To Radio" + callsign lawan besar, di bawah header ---
        Dim yKepada As Integer = header.Bottom + 40
        ' yKepada = 280+40 = 320. The label sits at (80,342), and the large callsign starts at
        ' x=250 so it follows the label on the same band.
        Using fLabel As New Font("Segoe UI", 34, FontStyle.Regular, GraphicsUnit.Pixel)
            g.DrawString("To Radio", fLabel, New SolidBrush(Color.FromArgb(120, 80, 45)), panel.X + 50, yKepada + 22)
        End Using
        Using fKe As New Font("Arial Black", 84, FontStyle.Bold, GraphicsUnit.Pixel)
            ' Unlike the name and title, the other station's callsign is drawn at a fixed 84 px
            ' without shrinking.
            g.DrawString(d.KeCall, fKe, New SolidBrush(tua), panel.X + 220, yKepada - 8)
        End Using
        If d.Nama <> "" Then
            Using fNama As New Font("Segoe UI", 30, FontStyle.Italic, GraphicsUnit.Pixel)
                ' The name box starts at x=256 under the callsign and is 1060 px wide. It is
                ' skipped entirely when Nama is empty.
                TulisPas(g, d.Nama, fNama, Color.FromArgb(110, 75, 40), New RectangleF(panel.X + 226, yKepada + 100, panel.Width - 280, 44))
            End Using
        End If

        ' --- Tabel detail 6 kolom (Date, Time, Band, Freq, Mode, Rst) ---
        GambarTabel(g, d, New Rectangle(panel.X + 50, yKepada + 165, panel.Width - 100, 170), tua)

        ' --- Pesan penutup ---
        Using fCatat As New Font("Georgia", 40, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Pixel)
            ' The closing line sits 120 px above the panel bottom (y=750) and is drawn at a fixed
            ' size with no fitting. Pesan is appended after a fixed English phrase.
            g.DrawString("Confirming our QSO.  " & d.Pesan, fCatat, New SolidBrush(tua), panel.X + 50, panel.Bottom - 120)
        End Using

        ' --- Credit di pojok kanan bawah ---
        Using fKaki As New Font("Segoe UI", 20, FontStyle.Regular, GraphicsUnit.Pixel)
            ' The credit is measured so its right edge lands 30 px inside the panel's right side.
            Dim teksKaki As String = "QSL Card dibuat dengan Logger QSO · N0CALL"
            Dim ukurKaki As SizeF = g.MeasureString(teksKaki, fKaki)
            g.DrawString(teksKaki, fKaki, New SolidBrush(Color.FromArgb(150, 110, 70)), panel.Right - ukurKaki.Width - 30, panel.Bottom - 42)
        End Using
    End Sub

    ' ----- Mode dengan latar kustom: gambar latar penuh, overlay semi-transparan -----
    Private Sub GambarDenganLatar(g As Graphics, d As DataQsl, latar As Image)
        ' Latar: gambar latar kustom di-fill penuh, pusat di tengah (center-crop)
        Dim skala As Single = Math.Max(LEBAR / CSng(latar.Width), TINGGI / CSng(latar.Height))
        ' The larger of the two ratios makes the image cover the whole card. For example, a
        ' 1920×1080 photo gives max(0.729, 0.833) = 0.833, so it is drawn 1600×900 at x=−100,
        ' cropping 100 px from each side.
        Dim lebarB As Single = latar.Width * skala
        Dim tinggiB As Single = latar.Height * skala
        ' Centring uses half the overflow as a negative offset on the axis that exceeds the card.
        g.DrawImage(latar, (LEBAR - lebarB) / 2, (TINGGI - tinggiB) / 2, lebarB, tinggiB)

        ' Panel teks semi-transparan agar teks tetap terbaca di atas latar foto
        Dim panel As New Rectangle(40, 500, LEBAR - 80, TINGGI - 540)
        ' The rounded panel covers the bottom strip (40,500)–(1360,860). The alpha-225 cream fill
        ' keeps text readable over the photo while letting it show faintly.
        Using bg As New SolidBrush(Color.FromArgb(225, 255, 252, 245))
            Using path As GraphicsPath = KotakBulat(panel, 22)
                g.FillPath(bg, path)
                Using bt As New Pen(WarnaTua, 3)
                    g.DrawPath(bt, path)
                End Using
            End Using
        End Using

        Dim tua As Color = WarnaTua
        ' x0 = 70 is the common left margin for the text rows in this layout.
        Dim x0 As Integer = panel.X + 30

        ' Baris pembuka: stasiun confirming QSO with
        Using fPembuka As New Font("Segoe UI", 30, FontStyle.Regular, GraphicsUnit.Pixel)
            ' This row combines the station callsign with a fixed English phrase. It is not
            ' shrink-fitted.
            g.DrawString(d.StasiunCall & "  confirming QSO with", fPembuka, New SolidBrush(Color.FromArgb(110, 75, 40)), x0, panel.Y + 26)
        End Using
        ' Callsign stasiun lawan besar
        Using fKe As New Font("Arial Black", 70, FontStyle.Bold, GraphicsUnit.Pixel)
            ' Drawn 6 px left of x0 so the heavy glyphs of the large callsign line up visually
            ' with the smaller rows.
            g.DrawString(d.KeCall, fKe, New SolidBrush(tua), x0 - 6, panel.Y + 62)
        End Using
        If d.Nama <> "" Then
            Using fNama As New Font("Segoe UI", 28, FontStyle.Italic, GraphicsUnit.Pixel)
                ' The name starts right after the measured width of the big callsign, at 80 +
                ' width. Its box runs to 30 px before the panel's right edge, and TulisPas shrinks
                ' the name into it.
                Dim xNama As Single = panel.X + 40 + g.MeasureString(d.KeCall, New Font("Arial Black", 70, FontStyle.Bold, GraphicsUnit.Pixel)).Width
                TulisPas(g, d.Nama, fNama, Color.FromArgb(110, 75, 40), New RectangleF(xNama, panel.Y + 92, panel.Right - xNama - 30, 40))
            End Using
        End If

        ' Tabel
        GambarTabel(g, d, New Rectangle(panel.X + 30, panel.Y + 160, panel.Width - 60, 150), tua)

        ' Pesan di bawah
        Using fPesan As New Font("Segoe UI", 22, FontStyle.Bold, GraphicsUnit.Pixel)
            ' One footer row combines message, operator and optional grid. It is drawn 44 px above
            ' the panel bottom without fitting.
            Dim txt As String = d.Pesan & "   ·   Op: " & d.OpCall &
                                If(d.Grid <> "", "   ·   Grid: " & d.Grid, "")
            g.DrawString(txt, fPesan, New SolidBrush(tua), panel.X + 30, panel.Bottom - 44)
        End Using
    End Sub

    ' ----- Helper menggambar tabel 6 kolom -----
    Private Sub GambarTabel(g As Graphics, d As DataQsl, r As Rectangle, tua As Color)
        ' judul, isi and bobot are parallel arrays indexed together. Adding a column means
        ' extending all three in the same order.
        Dim judul() As String = {"DATE (UTC)", "TIME (UTC)", "BAND", "FREQ (MHz)", "MODE", "UR RST"}
        Dim isi() As String = {d.Tanggal, d.Jam, d.Band, d.Freq, d.Mode, d.Rst}
        ' Relative column widths. Each column gets its weight's share of the table width.
        Dim bobot() As Single = {1.35F, 1.1F, 0.85F, 1.15F, 0.85F, 0.9F}

        Dim totalBobot As Single = 0
        ' The weights sum to 6.2.
        For Each w As Single In bobot : totalBobot += w : Next

        ' Tinggi header tabel
        Dim tinggiHeader As Integer = CInt(r.Height * 0.38)

        ' Latar header tabel
        Using kuasHeader As New SolidBrush(tua)
            ' The header row takes 38% of the table height, for example CInt(170×0.38) = 65 px in
            ' the default layout and 57 px in the 150 px table.
            g.FillRectangle(kuasHeader, r.X, r.Y, r.Width, tinggiHeader)
        End Using
        ' Latar isi tabel
        Using putih As New SolidBrush(Color.White)
            g.FillRectangle(putih, r.X, r.Y + tinggiHeader, r.Width, r.Height - tinggiHeader)
        End Using

        ' Header labels are centred both ways inside each column's header cell.
        Dim sfTengah As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
        Dim xSel As Single = r.X
        ' Font sizes derive from the row heights, so the same helper works for both table heights.
        ' At 170 px, the header font is 65×0.42 ≈ 27.3 px and the value font is 105×0.5 = 52.5 px.
        Using fHeader As New Font("Segoe UI", CSng(tinggiHeader * 0.42), FontStyle.Bold, GraphicsUnit.Pixel),
            fIsi As New Font("Consolas", CSng((r.Height - tinggiHeader) * 0.5), FontStyle.Bold, GraphicsUnit.Pixel),
            pembatas As New Pen(Color.FromArgb(200, 170, 130), 2)
            For i As Integer = 0 To judul.Length - 1
                ' Example for the default 1240 px table: DATE gets 1240×1.35/6.2 = 270, TIME 220,
                ' BAND 170, FREQ 230, MODE 170, RST 180, which sum back to 1240.
                Dim lebarKolom As Single = r.Width * bobot(i) / totalBobot
                g.DrawString(judul(i), fHeader, Brushes.White,
                             New RectangleF(xSel, r.Y, lebarKolom, tinggiHeader), sfTengah)
                ' Values get a 4 px inset on each side before shrink-fitting, so long entries stop
                ' short of the separators.
                TulisPasTengah(g, isi(i), fIsi, tua,
                               New RectangleF(xSel + 4, r.Y + tinggiHeader, lebarKolom - 8, r.Height - tinggiHeader))
                ' A separator is drawn on the left edge of every column after the first. It covers
                ' only the body row, inset 8 px top and bottom.
                If i > 0 Then
                    g.DrawLine(pembatas, xSel, r.Y + tinggiHeader + 8, xSel, r.Bottom - 8)
                End If
                xSel += lebarKolom
            Next
        End Using

        ' Bingkai luar tabel
        Using pinggir As New Pen(tua, 3)
            ' The frame is drawn last so it sits over the fills' edges.
            g.DrawRectangle(pinggir, r)
        End Using
    End Sub

    ' ===================================================================
    ' Helper teks
    ' ===================================================================

    ''' <summary>
    ''' Menulis teks besar dengan bayangan gelap agar terbaca di atas kayu.
    ''' </summary>
    Private Sub TulisDenganBayangan(g As Graphics, teks As String, f As Font, warna As Color, x As Single, y As Single)
        ' The shadow is drawn first, offset 4 px right and down in translucent black, so the
        ' coloured text lands on top of it.
        Using bayangan As New SolidBrush(Color.FromArgb(110, 0, 0, 0))
            g.DrawString(teks, f, bayangan, x + 4, y + 4)
        End Using
        Using b As New SolidBrush(warna)
            g.DrawString(teks, f, b, x, y)
        End Using
    End Sub

    ''' <summary>
    ''' Menulis teks rata kiri, di tengah bidang secara vertikal.
    ''' Ukuran otomatis dikecilkan jika terlalu lebar.
    ''' </summary>
    Private Sub TulisPas(g As Graphics, teks As String, f As Font, warna As Color, r As RectangleF)
        ' Null or empty text draws nothing. Sizes are treated as pixels, so f must be a
        ' GraphicsUnit.Pixel font or the first shrink step changes scale.
        If String.IsNullOrEmpty(teks) Then Return
        Dim ukuran As Single = f.Size
        Dim pakai As Font = f
        ' Shrinks 2 px per step until the measured width fits or the size reaches 10 or less. Text
        ' that still does not fit at that point is drawn overflowing.
        While g.MeasureString(teks, pakai).Width > r.Width AndAlso ukuran > 10
            ukuran -= 2
            ' Only fonts created here are disposed. The caller's font f is left to the caller.
            If pakai IsNot f Then pakai.Dispose()
            pakai = New Font(f.FontFamily, ukuran, f.Style, GraphicsUnit.Pixel)
        End While
        Using b As New SolidBrush(warna)
            ' Vertical centring uses the font's line height, so a shrunken font stays centred in
            ' the box.
            g.DrawString(teks, pakai, b, r.X, r.Y + (r.Height - pakai.GetHeight(g)) / 2)
        End Using
        If pakai IsNot f Then pakai.Dispose()
    End Sub

    ''' <summary>
    ''' Menulis teks rata tengah baik horizontal maupun vertikal.
    ''' </summary>
    Private Sub TulisPasTengah(g As Graphics, teks As String, f As Font, warna As Color, r As RectangleF)
        ' Uses the same shrink loop as TulisPas, with the same pixel-unit precondition and the
        ' same 10 px floor.
        If String.IsNullOrEmpty(teks) Then Return
        Dim ukuran As Single = f.Size
        Dim pakai As Font = f
        While g.MeasureString(teks, pakai).Width > r.Width AndAlso ukuran > 10
            ukuran -= 2
            If pakai IsNot f Then pakai.Dispose()
            pakai = New Font(f.FontFamily, ukuran, f.Style, GraphicsUnit.Pixel)
        End While
        Dim sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
        Using b As New SolidBrush(warna)
            ' Drawing into the rectangle with a centring StringFormat centres the text in both
            ' directions. The layout rectangle also bounds text that still exceeds it.
            g.DrawString(teks, pakai, b, r, sf)
        End Using
        If pakai IsNot f Then pakai.Dispose()
    End Sub

    ''' <summary>
    ''' Membuat path "kotak bulat" untuk panel semi-transparan.
    ''' </summary>
    Private Function KotakBulat(r As Rectangle, rad As Integer) As GraphicsPath
        ' Builds a clockwise outline: top-left, top-right, bottom-right, then bottom-left quarter
        ' arcs of diameter 2×rad. AddArc joins consecutive arcs with straight edges. The caller
        ' disposes the returned path.
        Dim path As New GraphicsPath()
        Dim d As Integer = rad * 2
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        ' CloseFigure adds the final left edge from the last arc back to the first.
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Nama file kartu: KECALL_YYYYMMDD_HHmm.jpg
    ''' </summary>
    Public Function NamaFile(d As DataQsl) As String
        ' The callsign is uppercased and every character outside A–Z and 0–9 becomes an
        ' underscore, so "xx9yy/p" becomes "XX9YY_P". Date and time keep only digits, so a time of
        ' "14:05" becomes "1405".
        Dim callBersih As String = Regex.Replace(d.KeCall.ToUpper(), "[^A-Z0-9]", "_")
        Dim tgl As String = Regex.Replace(d.Tanggal, "[^0-9]", "")
        Dim jam As String = Regex.Replace(d.Jam, "[^0-9]", "")
        ' Contacts with the same callsign and the same date and time digits get the same name, so
        ' one file replaces the other.
        Return callBersih & "_" & tgl & "_" & jam & ".jpg"
    End Function

    ''' <summary>
    ''' Menyimpan bitmap sebagai JPG berkualitas baik.
    ''' </summary>
    Public Sub SimpanJpg(bmp As Bitmap, file As String)
        Dim jpgCodec As ImageCodecInfo = Nothing
        ' Keeps the last installed encoder whose MIME type is image/jpeg.
        For Each codec As ImageCodecInfo In ImageCodecInfo.GetImageEncoders()
            If codec.MimeType = "image/jpeg" Then jpgCodec = codec
        Next
        ' Without a matching encoder, the image is saved as JPEG with default settings.
        If jpgCodec Is Nothing Then
            bmp.Save(file, ImageFormat.Jpeg)
            Return
        End If
        Using encParams As New EncoderParameters(1)
            ' Quality 90 is passed as a Long because the JPEG quality parameter expects a 64-bit
            ' value.
            encParams.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 90L)
            bmp.Save(file, jpgCodec, encParams)
        End Using
    End Sub

    ' ===================================================================
    ' 5. Halaman web statis (download per kartu)
    ' ===================================================================

    ' Mengamankan string agar aman dipakai sebagai nilai JavaScript
    Private Function Js(s As String) As String
        ' Produces a double-quoted JavaScript string literal. Double quotes and backslashes are
        ' backslash-escaped, control characters become spaces, and a Nothing input becomes "".
        Dim b As New StringBuilder(Chr(34))
        For Each k As Char In If(s, "")
            Select Case k
                Case Chr(34) : b.Append("\" & Chr(34))
                Case "\"c : b.Append("\\")
                Case "<"c : b.Append("<")
                Case ">"c : b.Append(">")
                Case Else
                    ' Replacing control characters keeps line breaks from splitting the literal
                    ' across lines in data.js.
                    If Char.IsControl(k) Then b.Append(" ") Else b.Append(k)
            End Select
        Next
        b.Append(Chr(34))
        Return b.ToString()
    End Function

    ''' <summary>
    ''' Membuat data.js (daftar kartu beserta nama file gambarnya) dan
    ''' index.html (halaman pencarian callsign untuk mengunduh kartu) di folder.
    ''' index.html bisa langsung dibuka dengan ?call=CALLSIGN.
    ''' </summary>
    Public Sub TulisHalamanWeb(folder As String, stasiun As String, kegiatan As String, kartu As List(Of DataQsl))
        ' data.js assigns a single object to window.QSL_DATA. Every string value passes through
        ' Js, and each card's file field comes from NamaFile.
        Dim sb As New StringBuilder()
        sb.AppendLine("// Dibuat otomatis oleh Logger QSO - jangan diubah manual")
        sb.AppendLine("window.QSL_DATA = {")
        sb.AppendLine("  ""event"": " & Js(kegiatan) & ",")
        sb.AppendLine("  ""station"": " & Js(stasiun) & ",")
        sb.AppendLine("  ""cards"": [")
        For i As Integer = 0 To kartu.Count - 1
            Dim k As DataQsl = kartu(i)
            sb.Append("    {""call"": " & Js(k.KeCall) & ", ""date"": " & Js(k.Tanggal) &
                      ", ""time"": " & Js(k.Jam) & ", ""band"": " & Js(k.Band) &
                      ", ""mode"": " & Js(k.Mode) & ", ""file"": " & Js(NamaFile(k)) &
                      "}")
            ' A comma follows every entry except the last. An empty list yields an empty cards
            ' array.
            sb.AppendLine(If(i < kartu.Count - 1, ",", ""))
        Next
        sb.AppendLine("  ]")
        sb.AppendLine("};")
        ' UTF8Encoding(False) writes without a byte-order mark. Both files are overwritten each
        ' time.
        File.WriteAllText(Path.Combine(folder, "data.js"), sb.ToString(), New UTF8Encoding(False))

        ' index.html is fixed content and embeds no card data. It picks up data.js from the same
        ' folder at load time.
        File.WriteAllText(Path.Combine(folder, "index.html"),
                          HalamanHtml(), New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' The returned page is static: styles, a search form, and a script that reads window.QSL_DATA
    ''' and builds result tiles in the DOM.
    ''' </summary>
    Private Function HalamanHtml() As String
        Dim h As New StringBuilder()
        h.AppendLine("<!DOCTYPE html>")
        h.AppendLine("<html lang=""id"">")
        h.AppendLine("<head>")
        h.AppendLine("<meta charset=""UTF-8"">")
        h.AppendLine("<meta name=""viewport"" content=""width=device-width, initial-scale=1.0"">")
        h.AppendLine("<title>Download QSL Card</title>")
        h.AppendLine("<style>")
        h.AppendLine("  * { box-sizing: border-box; }")
        h.AppendLine("  body {")
        h.AppendLine("    margin: 0; min-height: 100vh;")
        h.AppendLine("    font-family: ""Segoe UI"", Arial, sans-serif; color: #3c2412;")
        h.AppendLine("    background-color: #8b5a2b;")
        h.AppendLine("    background-image: repeating-linear-gradient(0deg, rgba(0,0,0,.06) 0 2px, transparent 2px 9px),")
        h.AppendLine("                      linear-gradient(180deg, #9e6838, #7a4a22);")
        h.AppendLine("    background-attachment: fixed;")
        h.AppendLine("  }")
        h.AppendLine("  .wrap { width: min(980px, 94%); margin: 0 auto; padding: 34px 0 40px; }")
        h.AppendLine("  .card { background: #faf3e6; border: 2px solid #4e2e16; border-radius: 14px; overflow: hidden;")
        h.AppendLine("          box-shadow: 0 18px 50px rgba(0,0,0,.35); }")
        h.AppendLine("  .head { background: #4e2e16; color: #fff; padding: 26px 30px; }")
        h.AppendLine("  .head h1 { margin: 0; font-size: clamp(24px, 5vw, 36px); letter-spacing: .5px; }")
        h.AppendLine("  .head p { margin: 6px 0 0; color: #f1d9b0; }")
        h.AppendLine("  .isi { padding: 26px 30px 30px; }")
        h.AppendLine("  .cari { display: flex; gap: 10px; flex-wrap: wrap; }")
        h.AppendLine("  .cari input { flex: 1 1 220px; font-size: 20px; padding: 12px 14px; border: 2px solid #8a5a2c;")
        h.AppendLine("                border-radius: 10px; text-transform: uppercase; background: #fff; color: #3c2412; }")
        h.AppendLine("  .cari button { font-size: 17px; font-weight: 700; padding: 12px 26px; border: 0; border-radius: 10px;")
        h.AppendLine("                 background: #80502a; color: #fff; cursor: pointer; }")
        h.AppendLine("  .cari button:hover { background: #a06630; }")
        h.AppendLine("  .info { margin: 16px 0 0; color: #6b4a2c; min-height: 22px; }")
        h.AppendLine("  .hasil { display: grid; grid-template-columns: repeat(auto-fill, minmax(280px, 1fr)); gap: 18px; margin-top: 18px; }")
        h.AppendLine("  .qsl { background: #fff; border: 1px solid #e1cba6; border-radius: 10px; overflow: hidden; }")
        h.AppendLine("  .qsl img { display: block; width: 100%; height: auto; cursor: zoom-in; }")
        h.AppendLine("  .qsl .ket { padding: 10px 12px; font-size: 14px; display: flex; justify-content: space-between; align-items: center; gap: 8px; }")
        h.AppendLine("  .qsl a { background: #80502a; color: #fff; text-decoration: none; font-weight: 700; padding: 8px 12px;")
        h.AppendLine("           border-radius: 8px; white-space: nowrap; }")
        h.AppendLine("  .qsl a:hover { background: #a06630; }")
        h.AppendLine("  footer { text-align: center; color: #f6e6c8; font-size: 13px; margin-top: 18px; }")
        h.AppendLine("  @media (max-width: 600px) { .head, .isi { padding: 20px; } }")
        h.AppendLine("</style>")
        h.AppendLine("</head>")
        h.AppendLine("<body>")
        h.AppendLine("<div class=""wrap"">")
        h.AppendLine("  <div class=""card"">")
        h.AppendLine("    <div class=""head"">")
        h.AppendLine("      <h1 id=""judul"">QSL Card</h1>")
        h.AppendLine("      <p id=""subjudul"">Ketik callsign Anda untuk mengunduh QSL Card.</p>")
        h.AppendLine("    </div>")
        h.AppendLine("    <div class=""isi"">")
        h.AppendLine("      <form class=""cari"" onsubmit=""cari(); return false;"">")
        h.AppendLine("        <input id=""callsign"" placeholder=""Callsign Anda, mis. YD1ABC"" autocomplete=""off"" autofocus>")
        h.AppendLine("        <button type=""submit"">Cari QSL</button>")
        h.AppendLine("      </form>")
        h.AppendLine("      <p class=""info"" id=""info""></p>")
        h.AppendLine("      <div class=""hasil"" id=""hasil""></div>")
        h.AppendLine("    </div>")
        h.AppendLine("  </div>")
        h.AppendLine("  <footer id=""kaki"">QSL Card dibuat dengan Logger QSO &middot; N0CALL</footer>")
        h.AppendLine("</div>")
        h.AppendLine("")
        ' data.js is loaded with a plain script tag before the page script runs, so QSL_DATA is
        ' already defined when the inline code reads it.
        h.AppendLine("<script src=""data.js""></script>")
        h.AppendLine("<script>")
        ' When data.js is missing or fails to load, the page falls back to an empty data set and
        ' every search reports no match.
        h.AppendLine("  var data = window.QSL_DATA || { event: """", station: """", cards: [] };")
        h.AppendLine("  if (data.station) {")
        h.AppendLine("    document.getElementById(""judul"").textContent = ""QSL Card "" + data.station;")
        h.AppendLine("    document.title = ""QSL Card "" + data.station + (data.event ? "" - "" + data.event : """");")
        h.AppendLine("  }")
        h.AppendLine("  if (data.event) {")
        h.AppendLine("    document.getElementById(""subjudul"").textContent = data.event + "" — ketik callsign Anda untuk mengunduh QSL Card."";")
        h.AppendLine("  }")
        h.AppendLine("")
        ' Uppercases the input and strips everything except letters, digits and "/". Stored calls
        ' and typed input are normalised the same way before comparison.
        h.AppendLine("  function bersih(s) { return (s || """").toUpperCase().replace(/[^A-Z0-9\/]/g, """"); }")
        h.AppendLine("")
        h.AppendLine("  function cari() {")
        h.AppendLine("    var cs = bersih(document.getElementById(""callsign"").value);")
        h.AppendLine("    var info = document.getElementById(""info"");")
        h.AppendLine("    var hasil = document.getElementById(""hasil"");")
        h.AppendLine("    hasil.innerHTML = """";")
        ' Inputs shorter than 3 characters after cleaning are rejected before any search.
        h.AppendLine("    if (cs.length < 3) { info.textContent = ""Masukkan callsign minimal 3 karakter.""; return; }")
        h.AppendLine("")
        ' Matching is exact on the cleaned callsign, not a prefix search. All cards for that call
        ' are listed.
        h.AppendLine("    var cocok = data.cards.filter(function (c) { return bersih(c.call) === cs; });")
        h.AppendLine("    if (cocok.length === 0) {")
        h.AppendLine("      info.textContent = ""QSL untuk "" + cs + "" belum ada. Pastikan callsign benar, atau hubungi "" + (data.station || ""operator"") + ""."";")
        h.AppendLine("      return;")
        h.AppendLine("    }")
        h.AppendLine("    info.textContent = ""Ditemukan "" + cocok.length + "" QSL Card untuk "" + cs + "". Terima kasih atas QSO-nya, 73!"";")
        h.AppendLine("")
        h.AppendLine("    cocok.forEach(function (c) {")
        h.AppendLine("      var kotak = document.createElement(""div"");")
        h.AppendLine("      kotak.className = ""qsl"";")
        h.AppendLine("")
        h.AppendLine("      var img = document.createElement(""img"");")
        ' c.file is a relative name, so images resolve against the folder that holds index.html.
        h.AppendLine("      img.src = c.file; img.alt = ""QSL "" + c.call;")
        h.AppendLine("      img.onclick = function () { window.open(c.file, ""_blank""); };")
        h.AppendLine("      kotak.appendChild(img);")
        h.AppendLine("")
        h.AppendLine("      var ket = document.createElement(""div"");")
        h.AppendLine("      ket.className = ""ket"";")
        h.AppendLine("      var teks = document.createElement(""span"");")
        h.AppendLine("      teks.textContent = c.date + "" "" + c.time + "" UTC · "" + c.band + "" "" + c.mode;")
        h.AppendLine("      ket.appendChild(teks);")
        h.AppendLine("")
        h.AppendLine("      var a = document.createElement(""a"");")
        ' The download attribute suggests the card's own file name when saving.
        h.AppendLine("      a.href = c.file; a.download = c.file; a.textContent = ""⬇ Download"";")
        h.AppendLine("      ket.appendChild(a);")
        h.AppendLine("")
        h.AppendLine("      kotak.appendChild(ket);")
        h.AppendLine("      hasil.appendChild(kotak);")
        h.AppendLine("    });")
        h.AppendLine("  }")
        h.AppendLine("")
        h.AppendLine("  // Bisa langsung dibuka dengan ?call=YD1ABC")
        ' A ?call= query value fills the input and runs the search immediately when the page
        ' loads.
        h.AppendLine("  var q = new URLSearchParams(location.search).get(""call"");")
        h.AppendLine("  if (q) { document.getElementById(""callsign"").value = q; cari(); }")
        h.AppendLine("</script>")
        h.AppendLine("</body>")
        h.AppendLine("</html>")
        Return h.ToString()
    End Function

End Module
