Public Class frmMain

    ''' <summary>
    ''' Replaces the designer's fixed label text with the localized "txt0001" string.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Label1.Text = GetLocalizedResourceString("txt0001")
    End Sub

End Class
