''' <summary>
''' Wadah data untuk kartu QSL.
''' </summary>
Public Class DataQsl
    ''' <summary>
    ''' Every field starts as an empty string, so a new card never holds Nothing.
    ''' </summary>
    Public StasiunCall As String = ""
    Public OpCall As String = ""
    Public Grid As String = ""

    ''' <summary>
    ''' Keterangan kegiatan (radio amatir / Konferensi Asia Afrika / dll).
    ''' </summary>
    Public Kegiatan As String = ""

    Public KeCall As String = ""
    Public Nama As String = ""
    Public Tanggal As String = ""
    Public Jam As String = ""
    Public Band As String = ""
    Public Freq As String = ""
    Public Mode As String = ""
    Public Rst As String = ""

    ''' <summary>
    ''' Default card message, used unless it is replaced.
    ''' </summary>
    Public Pesan As String = "TNX QSO 73!"
End Class
