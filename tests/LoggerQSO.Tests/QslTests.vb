Imports System.Drawing.Imaging

''' <summary>
''' Checks QSL card drawing and file naming, the QSL dialog's options, the web page written beside
''' the cards, and the wood theme helpers.
''' </summary>
Public Class QslTests

    ''' <summary>
    ''' Builds one card's data with fixed values, varying only the contacted callsign.
    ''' </summary>
    Private Shared Function Kartu(keCall As String) As DataQsl
        Return New DataQsl With {.StasiunCall = "YB0ABC", .OpCall = "YB1OP", .Grid = "OI33", .Kegiatan = "Field Day", .KeCall = keCall,
                                 .Nama = "Budi", .Tanggal = "2026-12-15", .Jam = "14:05", .Band = "20m", .Freq = "14.250", .Mode = "SSB", .Rst = "59"}
    End Function

    ''' <summary>
    ''' Samples one pixel near the top-left corner: true only for pure red, which tells the red test
    ''' background from the built-in design.
    ''' </summary>
    Private Shared Function Merah(gambar As Image) As Boolean
        Return CType(gambar, Bitmap).GetPixel(5, 5).ToArgb() = Color.Red.ToArgb()
    End Function

    <Fact>
    Public Sub QslCards_PreviewBackgroundResetAndOneJpgPerContactWithTheWebPage()
        Dim semua As New List(Of DataQsl) From {Kartu("YC2XYZ"), Kartu("yd1abc/p")}
        ' A solid red PNG is written as qsl_latar.png in the program folder, and ResetLatar runs
        ' after that but before the dialog opens, so the preview below is expected to show this
        ' file.
        Dim latar = Path.Combine(Application.StartupPath, "qsl_latar.png")
        Using b As New Bitmap(140, 90), g = Graphics.FromImage(b)
            g.Clear(Color.Red)
            b.Save(latar, ImageFormat.Png)
        End Using
        QslCard.ResetLatar()
        Using frm As New FrmQsl(semua, semua(1), "YB0ABC", "Field Day")
            Dim pratinjau = Ambil(Of PictureBox)(frm, "picPratinjau")
            ' The preview is full card size, LEBAR by TINGGI, and red at the sampled pixel.
            Assert.Equal(New Size(QslCard.LEBAR, QslCard.TINGGI), pratinjau.Image.Size)
            Assert.True(Merah(pratinjau.Image))
            Assert.Equal("Gambar latar: qsl_latar.png", Ambil(Of Label)(frm, "lblLatar").Text)
            ' Removing the background deletes the file from disk and redraws the preview without
            ' red.
            Jalankan(frm, "btnHapusLatar_Click")
            Assert.False(File.Exists(latar))
            Assert.False(Merah(pratinjau.Image))
            Assert.Equal("Desain bawaan (tema kayu).", Ambil(Of Label)(frm, "lblLatar").Text)
        End Using

        Dim folder = Path.Combine(Path.GetTempPath(), "QSL_Field_Day")
        ' Deleting the folder first keeps leftovers from earlier runs out of the exact file list
        ' asserted below.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        For Each d In semua
            Using gambar = QslCard.Gambar(d)
                ' File names upper-case the callsign, turn "/" into "_" and append the date
                ' without dashes and the time without colon, so yd1abc/p at 14:05 ends in
                ' _1405.jpg.
                QslCard.SimpanJpg(gambar, Path.Combine(folder, QslCard.NamaFile(d)))
            End Using
        Next
        QslCard.TulisHalamanWeb(folder, "YB0ABC", "Field Day", semua)
        ' Ordinal sorting puts the upper-case .jpg names before data.js and index.html.
        Assert.Equal({"YC2XYZ_20261215_1405.jpg", "YD1ABC_P_20261215_1405.jpg", "data.js", "index.html"},
                     Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray())
        Using jpg = Image.FromFile(Path.Combine(folder, "YC2XYZ_20261215_1405.jpg"))
            ' The format GUID checks the file is really JPEG, not just named so.
            Assert.Equal(ImageFormat.Jpeg.Guid, jpg.RawFormat.Guid)
            Assert.Equal(QslCard.LEBAR, jpg.Width)
        End Using
        ' data.js names each card by its file, and index.html loads data.js.
        Assert.Contains("""file"": ""YD1ABC_P_20261215_1405.jpg""", File.ReadAllText(Path.Combine(folder, "data.js")))
        Assert.Contains("<script src=""data.js""></script>", File.ReadAllText(Path.Combine(folder, "index.html")))
    End Sub

    <Fact>
    Public Sub WebPageOption_OnlyForAllContacts()
        Dim semua As New List(Of DataQsl) From {Kartu("YC2XYZ")}
        ' With a chosen contact the dialog starts on the selected option and the web option is
        ' disabled until all contacts is picked.
        Using frm As New FrmQsl(semua, semua(0), "YB0ABC", "Field Day")
            Dim web = Ambil(Of CheckBox)(frm, "chkWeb")
            Assert.True(Ambil(Of RadioButton)(frm, "rdoTerpilih").Checked)
            Assert.False(web.Enabled)
            Ambil(Of RadioButton)(frm, "rdoSemua").Checked = True
            Assert.True(web.Enabled)
        End Using
        ' With Nothing as the chosen contact, the selected option is disabled and all contacts is
        ' checked from the start.
        Using frm As New FrmQsl(semua, Nothing, "YB0ABC", "Field Day")
            Assert.False(Ambil(Of RadioButton)(frm, "rdoTerpilih").Enabled)
            Assert.True(Ambil(Of RadioButton)(frm, "rdoSemua").Checked)
            Assert.True(Ambil(Of CheckBox)(frm, "chkWeb").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub DataJs_QuotesEveryValueOnOneLine()
        Dim folder = Path.Combine(Path.GetTempPath(), "QSL_Kutip")
        Directory.CreateDirectory(folder)
        Dim d = Kartu("YC2XYZ")
        d.Band = "2""m"
        ' Quotes, a backslash and a CR LF test escaping in data.js: quotes become \", the
        ' backslash is doubled and each of CR and LF becomes a space, so every value stays on one
        ' line.
        QslCard.TulisHalamanWeb(folder, "YB0\ABC", "Kontes ""17""" & vbCrLf & "Agustus", New List(Of DataQsl) From {d})
        Dim js = File.ReadAllText(Path.Combine(folder, "data.js"))
        Assert.Contains("""event"": ""Kontes \""17\""  Agustus"",", js)
        Assert.Contains("""station"": ""YB0\\ABC"",", js)
        Assert.Contains("""band"": ""2\""m""", js)
    End Sub

    <Fact>
    Public Sub WoodTheme_PaintsFormsButtonsTablesAndBorders()
        Using f As New Form(), tombol As New Button(), tabel As New DataGridView()
            TemaKayu.Pasang(f)
            ' The form background is a tiled 512 by 512 wood image, the same instance
            ' AmbilGambarKayu returns.
            Assert.Same(TemaKayu.AmbilGambarKayu(), f.BackgroundImage)
            Assert.Equal(ImageLayout.Tile, f.BackgroundImageLayout)
            Assert.Equal(New Size(512, 512), f.BackgroundImage.Size)

            ' The flag chooses the back colour, Tombol when true and TombolMuda when false, and
            ' the fore colour is Tua.
            TemaKayu.GayaTombol(tombol, True)
            Assert.Equal(TemaKayu.Tombol, tombol.BackColor)
            TemaKayu.GayaTombol(tombol, False)
            Assert.Equal(TemaKayu.TombolMuda, tombol.BackColor)
            Assert.Equal(TemaKayu.Tua, tombol.ForeColor)

            ' Tables become read-only with full-row selection and a Tua header background.
            TemaKayu.GayaTabel(tabel)
            Assert.True(tabel.ReadOnly)
            Assert.Equal(DataGridViewSelectionMode.FullRowSelect, tabel.SelectionMode)
            Assert.Equal(TemaKayu.Tua, tabel.ColumnHeadersDefaultCellStyle.BackColor)
        End Using

        ' AmbilLogo reads orari.png from the program folder; the 30 by 20 file written here is
        ' deleted in Finally so later tests never see it.
        Dim logo = Path.Combine(Application.StartupPath, "orari.png")
        Using b As New Bitmap(30, 20)
            b.Save(logo, ImageFormat.Png)
        End Using
        Try
            Assert.Equal(New Size(30, 20), TemaKayu.AmbilLogo().Size)
        Finally
            File.Delete(logo)
        End Try

        Using panel As New Panel() With {.Size = New Size(200, 80), .Text = "Log"}, b As New Bitmap(200, 80), g = Graphics.FromImage(b)
            ' On a 200 by 80 bitmap the border paints the left edge and the top line far right,
            ' while the centre and the top line at (12, 8) stay transparent.
            TemaKayu.GambarBorderPanel(panel, New PaintEventArgs(g, New Rectangle(0, 0, 200, 80)))
            Assert.True(b.GetPixel(1, 40).A > 0)
            Assert.True(b.GetPixel(150, 8).A > 0)
            Assert.Equal(0, b.GetPixel(100, 40).A)
            Assert.Equal(0, b.GetPixel(12, 8).A)
        End Using
    End Sub

End Class
