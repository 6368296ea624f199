Public Class frmMain

    ''' <summary>
    ''' Creates the folder tree, then copies the software into it; each step reports in txtLog and
    ''' txtReply.
    ''' </summary>
    Private Sub btnInstalla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstalla.Click
        CreaCartelle()
        CopiaCartelle()
    End Sub

End Class
