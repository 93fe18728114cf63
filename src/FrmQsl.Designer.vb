Partial Class FrmQsl
    Inherits Form

    Private rdoTerpilih As New RadioButton()
    Private rdoSemua As New RadioButton()
    Private txtPesan As New TextBox()
    Private chkWeb As New CheckBox()
    Private picPratinjau As New PictureBox()
    Private lblLatar As New Label()
    Private lblStatus As New Label()

End Class
