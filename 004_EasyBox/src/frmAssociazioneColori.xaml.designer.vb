Partial Public Class frmAssociazioneColori
End Class
