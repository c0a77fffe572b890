Imports System.Reflection
Imports System.Text
Imports System.Threading

Public Class AdTests
    ''' <summary>
    ''' The same yyyy-MM-dd form that DownDate compares against the date-file text.
    ''' </summary>
    Private ReadOnly Today As String = Format(Now, "yyyy-MM-dd")

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with the settings
        ' pointing here and no ad files.
        AdServer.PointSettingsHere()
    End Sub

    <Fact>
    Public Sub AdsAreDownloadedOnceADayAndRead()
        ' The XML lists three ads, but the zip holds images for only the first two.
        Dim Zip As Byte() = AdServer.MakeZip(Tuple.Create("RenmeVex.xml", Encoding.UTF8.GetBytes(AdServer.ThreeAds)),
                                             Tuple.Create("ad1.png", AdServer.Png()), Tuple.Create("ad2.png", AdServer.Png()))
        Using Server As New AdServer(200, Zip)
            PubAD.ThreadADFileDownload()
            Assert.True(AdServer.WaitFor(Function() AdServer.DownDate() = Today))
            Assert.True(File.Exists(Path.Combine(AdServer.ADDir, "ad2.png")))

            Dim Ads As List(Of RalmevelAD_Entity) = PubAD.GetADImageFile()
            ' Only ads whose image file exists are returned, in XML order.
            Assert.Equal({"http://ad/1", "http://ad/2"}, Ads.Select(Function(OneAD) OneAD.ImgLinkUrl))
            Assert.All(Ads, Sub(OneAD) Assert.Equal(8, OneAD.OneImage.Width))

            Dim Asked As Integer = Server.Requests
            ' A second call on the same day must send no request; the pause gives the download
            ' thread time to do so if it wrongly would.
            PubAD.ThreadADFileDownload()
            Thread.Sleep(1500)
            Assert.Equal(Asked, Server.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub FailingStepsWriteNoDate()
        ' With no files at all, the list is empty.
        Assert.Empty(PubAD.GetADImageFile())

        Using Server As New AdServer(404, {})
            PubAD.ThreadADFileDownload()
            ' Requests is counted per server, so this waits for the first request to the 404
            ' server.
            Assert.True(AdServer.WaitFor(Function() Server.Requests = 1))
            Thread.Sleep(1000)
        End Using
        ' A failed step must leave no folder and no date, so the next call tries again.
        Assert.False(Directory.Exists(AdServer.ADDir))
        Assert.Equal("", AdServer.DownDate())

        Using Server As New AdServer(200, Encoding.UTF8.GetBytes("no zip"))
            PubAD.ThreadADFileDownload()
            ' This fresh server must receive two requests before a body that is not a zip is
            ' rejected, again without writing a date.
            Assert.True(AdServer.WaitFor(Function() Server.Requests = 2))
            Thread.Sleep(1000)
        End Using
        Assert.Equal("", AdServer.DownDate())

        ' An entry named ../x must be written neither above the ad folder nor inside it, yet the
        ' download still counts as done and records today's date.
        Using Server As New AdServer(200, AdServer.MakeZip(Tuple.Create("../x", {CByte(1)})))
            PubAD.ThreadADFileDownload()
            Assert.True(AdServer.WaitFor(Function() AdServer.DownDate() = Today))
        End Using
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(AdServer.ADDir), "x")))
        Assert.False(File.Exists(Path.Combine(AdServer.ADDir, "x")))
    End Sub

    <Fact>
    Public Sub StartedMainFormShowsTheAdsWhoseImagesExist()
        Directory.CreateDirectory(AdServer.ADDir)
        File.WriteAllText(Path.Combine(AdServer.ADDir, "RenmeVex.xml"), AdServer.ThreeAds)
        File.WriteAllBytes(Path.Combine(AdServer.ADDir, "ad1.png"), AdServer.Png())
        File.WriteAllBytes(Path.Combine(AdServer.ADDir, "ad2.png"), AdServer.Png())
        File.WriteAllText(AdServer.ADZipControl, Today)
        '与程序启动时一样由 My.Application 建立主窗体
        Dim App As RenmeVex.My.MyApplication = RenmeVex.My.MyProject.Application
        Dim Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' OnCreateMainForm and the MainForm property are non-public, so reflection reaches them.
        App.GetType().GetMethod("OnCreateMainForm", Flags).Invoke(App, Nothing)
        Using Form As MainForm = CType(App.GetType().GetProperty("MainForm", Flags).GetValue(App), MainForm)
            Form.Show()
            ' Three ads are listed, but only two images exist, so exactly two pictures carry an
            ' image.
            Assert.Equal(2, Form.ADPanel.Controls.OfType(Of PictureBox)().Count(Function(Picture) Picture.Image IsNot Nothing))
        End Using
    End Sub
End Class
