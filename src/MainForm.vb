''' <summary>
''' Builds one auto-sized, clickable picture in ADPanel for each ad that PubAD.GetADImageFile
''' returns, then starts PubAD's download. The click handler opens the link kept in the clicked
''' picture's Tag.
''' </summary>
Public Class MainForm

    '显示本地广告，并启动每天一次的广告下载
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        For Each OneAD As RalmevelAD_Entity In PubAD.GetADImageFile()
            Dim ADPicture As New PictureBox
            ADPicture.Image = OneAD.OneImage
            ADPicture.SizeMode = PictureBoxSizeMode.AutoSize
            ADPicture.Cursor = Cursors.Hand
            ' The link rides in Tag so that the single shared handler can recover it from the
            ' sender.
            ADPicture.Tag = OneAD.ImgLinkUrl
            AddHandler ADPicture.Click, AddressOf ADPicture_Click
            ADPanel.Controls.Add(ADPicture)
        Next
        PubAD.ThreadADFileDownload()
    End Sub

    '打开广告链接
    Private Sub ADPicture_Click(ByVal sender As Object, ByVal e As EventArgs)
        Process.Start(CType(sender, PictureBox).Tag.ToString())
    End Sub
End Class
