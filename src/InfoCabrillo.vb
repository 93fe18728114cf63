''' <summary>
''' Header values are written verbatim into the Cabrillo header, so each must already be a valid
''' category keyword. The defaults apply when the caller sets nothing.
''' </summary>
Public Class InfoCabrillo
    Public Property NamaKontes As String = ""
    Public Property KategoriOperator As String = "SINGLE-OP"
    ' SINGLE-OP, MULTI-OP, CHECKLOG
    Public Property KategoriBand As String = "ALL"
    ' ALL, SINGLE-BAND
    Public Property KategoriPower As String = "HIGH"
    ' HIGH, LOW, QRP
    Public Property KategoriMode As String = "SSB"
    ' SSB, CW, MULTI-MODE, RTTY, DIGITAL
    Public Property NamaOperator As String = ""
    Public Property Klub As String = ""
    Public Property Alamat As String = ""
    Public Property Kota As String = ""
    Public Property Provinsi As String = ""
    Public Property Negara As String = "Indonesia"
End Class
