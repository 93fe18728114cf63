' Gives Windows Forms screens a wood look: a shared brown palette, a tiled wood background and
' helpers that restyle forms, buttons, grids and panel borders. The wood image and the logo are
' each searched for once, starting next to the executable and moving up through parent folders,
' and are then cached in module fields for every later caller. When no wood file is found, a grain
' bitmap is generated instead. The styling subs are independent and can be called in any order,
' though GambarBorderPanel must be attached as a Paint handler.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Reflection

''' <summary>
''' Modul tema ala kayu untuk program Logger QSO.
''' Warna, gambar serat kayu, logo orari, dan gaya kontrol
''' semua diatur dari sini.
''' </summary>
Public Module TemaKayu

    ''' <summary>
    ''' Palet warna (ala kayu).
    ''' </summary>
    Public ReadOnly Tua As Color = Color.FromArgb(78, 46, 22)
    ''' <summary>
    ''' Tombol and TombolHover style primary buttons, and the Muda pair styles secondary ones. Panel
    ''' is the grid background, BarisSelang colors alternate rows and Pilih colors the selected row.
    ''' </summary>
    Public ReadOnly Tombol As Color = Color.FromArgb(128, 79, 36)
    Public ReadOnly TombolHover As Color = Color.FromArgb(160, 102, 48)
    Public ReadOnly TombolMuda As Color = Color.FromArgb(236, 214, 178)
    Public ReadOnly TombolMudaHover As Color = Color.FromArgb(222, 192, 146)
    Public ReadOnly Panel As Color = Color.FromArgb(250, 243, 230)
    Public ReadOnly BarisSelang As Color = Color.FromArgb(246, 236, 218)
    Public ReadOnly Pilih As Color = Color.FromArgb(232, 196, 140)

    ''' <summary>
    ''' This one cached Image is assigned as BackgroundImage to every form passed to Pasang, so
    ''' forms share it and none of them owns it.
    ''' </summary>
    Private gambarKayu As Image = Nothing
    Private logoOrari As Image = Nothing
    ''' <summary>
    ''' This flag is kept apart from logoOrari because a failed search leaves the logo Nothing, and
    ''' the flag stops the disk search from running again.
    ''' </summary>
    Private logoSudahDicari As Boolean = False

    ''' <summary>
    ''' Sebar background kayu ke Form & hidupkan double buffer supaya tidak flicker.
    ''' </summary>
    Public Sub Pasang(f As Form)
        f.BackColor = Color.FromArgb(150, 98, 52)
        f.BackgroundImage = AmbilGambarKayu()
        f.BackgroundImageLayout = ImageLayout.Tile
        ' DoubleBuffered itu protected di Control, diaktifkan lewat reflection
        Dim p = GetType(Control).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' DoubleBuffered is protected on Control, so it is set through reflection; if the property
        ' is not found, nothing is set.
        If p IsNot Nothing Then p.SetValue(f, True, Nothing)
    End Sub

    ''' <summary>
    ''' Ambil gambar kayu (kayu.jpg di folder bin), kalau tidak ada pakai pola serat buatan.
    ''' </summary>
    Public Function AmbilGambarKayu() As Image
        ' The first call decides the image for the rest of the process.
        If gambarKayu IsNot Nothing Then
            Return gambarKayu
        End If

        Dim folder = Application.StartupPath
        ' Four folders are checked: the startup folder and up to three ancestors. For example,
        ' bin\Debug, then bin, then the project folder, then its parent.
        For naik As Integer = 0 To 3
            If String.IsNullOrEmpty(folder) Then Exit For
            ' Extensions are tried in this order, and the first file that loads wins.
            For Each nama In New String() {"kayu.jpg", "kayu.png", "kayu.jpeg", "kayu.bmp"}
                Dim lokasi = IO.Path.Combine(folder, nama)
                If IO.File.Exists(lokasi) Then
                    Try
                        Using asli = Image.FromFile(lokasi)
                            ' The image is copied into a new Bitmap so the using block can dispose
                            ' the loaded image, which keeps its file locked while it is alive.
                            gambarKayu = New Bitmap(asli)
                        End Using
                        Return gambarKayu
                    Catch
                    End Try
                End If
            Next
            ' A file that exists but cannot be loaded is skipped by the empty Catch, and the
            ' search goes on with the next name.
            Dim parent = IO.Directory.GetParent(folder)
            If parent Is Nothing Then Exit For
            folder = parent.FullName
        Next

        ' This is the fallback when all four folders have no loadable file. The result is cached
        ' like a loaded file.
        gambarKayu = BuatSeratKayu(512, 512)
        Return gambarKayu
    End Function

    ''' <summary>
    ''' Bikin pola serat kayu (garis-garis wavy) kalau file kayu.jpg nggak ada.
    ''' </summary>
    Private Function BuatSeratKayu(lebar As Integer, tinggi As Integer) As Bitmap
        Dim bmp As New Bitmap(lebar, tinggi)
        ' A fixed seed makes the generated grain identical on every run.
        Dim acak As New Random(718)

        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias

            Using kuas As New LinearGradientBrush(New Rectangle(0, 0, lebar, tinggi),
                                                  Color.FromArgb(158, 104, 56),
                                                  Color.FromArgb(136, 86, 44), 90.0F)
                g.FillRectangle(kuas, 0, 0, lebar, tinggi)
            End Using

            ' 141 wavy grain lines are drawn over the vertical gradient.
            For n As Integer = 0 To 140
                Dim y0 As Single = CSng(acak.NextDouble() * tinggi)
                Dim amp As Single = CSng(2.0 + acak.NextDouble() * 6.0)
                Dim fasa As Double = acak.NextDouble() * Math.PI * 2
                ' Next(3) returns 0, 1 or 2, so about two thirds of the lines are dark. Light
                ' lines get half the alpha, so a drawn alpha of 60 becomes 30.
                Dim gelap = acak.Next(3) > 0
                Dim alpha = acak.Next(30, 90)
                Dim warna = If(gelap, Color.FromArgb(alpha, 70, 40, 15), Color.FromArgb(alpha \ 2, 220, 170, 110))

                Using pena As New Pen(warna, CSng(0.6 + acak.NextDouble() * 1.8))
                    Dim titik As New List(Of PointF)
                    ' Points run from x = 0 to x = 512 in steps of 8, which gives 65 points. The
                    ' sine period equals the width, so the curve starts and ends at the same y and
                    ' the tile joins seamlessly side to side.
                    For x As Integer = 0 To lebar Step 8
                        Dim y = y0 + amp * CSng(Math.Sin(x * 2 * Math.PI / lebar + fasa))
                        titik.Add(New PointF(x, y))
                    Next
                    g.DrawCurve(pena, titik.ToArray())
                    ' The same curve is redrawn one tile height lower and then one tile height
                    ' higher. A line near the top or bottom edge therefore wraps onto the opposite
                    ' edge, so vertical tiling has no seam.
                    g.TranslateTransform(0, tinggi)
                    g.DrawCurve(pena, titik.ToArray())
                    g.TranslateTransform(0, -2 * tinggi)
                    g.DrawCurve(pena, titik.ToArray())
                    ' The transform is reset so the next line starts untranslated; the two
                    ' translations above only net to minus the tile height.
                    g.ResetTransform()
                End Using
            Next

            Using penaSambung As New Pen(Color.FromArgb(90, 50, 28, 10), 2.0F)
                ' Seam lines are drawn at y = 0, 128, 256, 384 and 512, like plank joints.
                For y As Integer = 0 To tinggi Step 128
                    g.DrawLine(penaSambung, 0, y, lebar, y)
                Next
            End Using
        End Using

        Return bmp
    End Function

    ''' <summary>
    ''' Ambil logo "orari" dari folder bin, untuk header bagian atas form.
    ''' Kalau tidak ada balikin Nothing (title standar tetap tampil).
    ''' </summary>
    Public Function AmbilLogo() As Image
        ' Both a found logo and an earlier failed search are returned from cache.
        If logoSudahDicari Then
            Return logoOrari
        End If
        ' The flag is set before searching, so a search that finds nothing is not repeated.
        logoSudahDicari = True

        Dim folder = Application.StartupPath
        For naik As Integer = 0 To 3
            If String.IsNullOrEmpty(folder) Then Exit For
            For Each nama In New String() {"orari.png", "orari.png.png", "orari.jpg", "orari.gif", "orari.bmp", "orari.ico"}
                Dim lokasi = IO.Path.Combine(folder, nama)
                If IO.File.Exists(lokasi) Then
                    Try
                        Using asli = Image.FromFile(lokasi)
                            logoOrari = New Bitmap(asli)
                        End Using
                        Return logoOrari
                    Catch
                    End Try
                End If
            Next
            Dim parent = IO.Directory.GetParent(folder)
            If parent Is Nothing Then Exit For
            folder = parent.FullName
        Next
        ' Nothing means no loadable logo was found in the four folders checked.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gambar border dengan celah untuk judul di sudut kiri atas (menggantikan GroupBox default).
    ''' Tema ala kayu: bingkai tipis warna cokelat tua, tanpa fill agar background kayu
    ''' tetap kelihatan.
    ''' </summary>
    Public Sub GambarBorderPanel(sender As Object, e As PaintEventArgs)
        ' This is meant to be a Paint handler. The sender must be a Control, or DirectCast throws.
        Dim c = DirectCast(sender, Control)
        Const pd As Integer = 8
        ' The caption gap is the text width plus 8. For example, 60 px of text gives a gap from x
        ' = 8 to x = 76 on the top edge.
        Dim lebarTeks As Integer = TextRenderer.MeasureText(c.Text, c.Font).Width + pd
        Dim x1 As Integer = pd
        Dim x2 As Integer = x1 + lebarTeks

        Using pena = New Pen(Tua, 1.5F)
            ' Edges sit at 1 and Width-2 or Height-2 so the 1.5 px pen is not clipped. The top
            ' edge sits at y = 8, level with the caption.
            e.Graphics.DrawLine(pena, 1, c.Height - 2, 1, pd)
            e.Graphics.DrawLine(pena, c.Width - 2, pd, c.Width - 2, c.Height - 2)
            e.Graphics.DrawLine(pena, 1, c.Height - 2, c.Width - 2, c.Height - 2)
            ' The top edge is drawn as two segments, leaving the gap between x1 and x2 open for
            ' the caption.
            e.Graphics.DrawLine(pena, 1, pd, x1, pd)
            e.Graphics.DrawLine(pena, x2, pd, c.Width - 2, pd)
        End Using
    End Sub

    ''' <summary>
    ''' Styling 1 tombol: tepi tua, hover lebih gelap.
    ''' Kalau utama = True pakai warna cokelat (aksi utama), kalau tidak cream.
    ''' </summary>
    Public Sub GayaTombol(b As Button, utama As Boolean)
        ' FlatAppearance colors only take effect when FlatStyle is Flat or Popup.
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = Tua
        b.FlatAppearance.BorderSize = 1
        b.Cursor = Cursors.Hand
        If utama Then
            b.BackColor = Tombol
            b.ForeColor = Color.White
            b.FlatAppearance.MouseOverBackColor = TombolHover
        Else
            b.BackColor = TombolMuda
            b.ForeColor = Tua
            b.FlatAppearance.MouseOverBackColor = TombolMudaHover
        End If
    End Sub

    ''' <summary>
    ''' Styling DataGridView biar tampilan tabel Log/Sinkronisasi serasi.
    ''' </summary>
    Public Sub GayaTabel(dgv As DataGridView)
        ' The grid is read-only and selects one full row at a time.
        dgv.ReadOnly = True
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToResizeRows = False
        dgv.MultiSelect = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgv.RowHeadersVisible = False
        dgv.BackgroundColor = Panel
        dgv.BorderStyle = BorderStyle.FixedSingle
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.GridColor = Color.FromArgb(225, 205, 170)
        ' Header visual styles must be disabled, or the custom header colors below are ignored.
        dgv.EnableHeadersVisualStyles = False

        dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Tua
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        ' The selection color matches the normal color so headers do not change color when
        ' selected.
        dgv.ColumnHeadersDefaultCellStyle.SelectionBackColor = Tua
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Padding = New Padding(4, 0, 0, 0)
        ' Resizing is disabled so the fixed 30 px header height stays as set.
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersHeight = 30

        ' RowTemplate only affects rows created later, so this should run before the grid is
        ' filled.
        dgv.RowTemplate.Height = 24
        dgv.DefaultCellStyle.Font = New Font("Segoe UI", 9.0F)
        dgv.DefaultCellStyle.Padding = New Padding(4, 0, 2, 0)
        dgv.DefaultCellStyle.BackColor = Color.White
        dgv.DefaultCellStyle.ForeColor = Color.FromArgb(50, 30, 15)
        dgv.DefaultCellStyle.SelectionBackColor = Pilih
        dgv.DefaultCellStyle.SelectionForeColor = Color.FromArgb(50, 30, 15)
        dgv.AlternatingRowsDefaultCellStyle.BackColor = BarisSelang

        ' Aktifkan double buffer agar scrolling tabel tidak flicker
        Dim p = GetType(DataGridView).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' This uses the same reflection step as Pasang, here to reduce flicker while scrolling.
        If p IsNot Nothing Then p.SetValue(dgv, True, Nothing)
    End Sub

End Module
