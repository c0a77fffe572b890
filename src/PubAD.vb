Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Threading
Imports Ionic.Zip

Public Class PubAD
    '线程下载
    Shared ADZipUrl As String = My.Settings.ADZipUrl
    ''' <summary>
    ''' Paths below are built by plain concatenation, so they assume this base directory ends with a
    ''' path separator; the ad folder then sits directly inside the application folder.
    ''' </summary>
    Shared AppPath As String = AppDomain.CurrentDomain.BaseDirectory
    Shared ADDir As String = AppPath & "RalmevelAD"
    ''' <summary>
    ''' Each successful download overwrites this archive, and its contents are extracted into ADDir
    ''' beside it.
    ''' </summary>
    Shared ADZip As String = ADDir & "\ADFile.zip"
    ''' <summary>
    ''' GetADImageFile reads this list of ads, which comes out of the extracted archive.
    ''' </summary>
    Shared ADXmlFile As String = ADDir & "\RenmeVex.xml"
    ''' <summary>
    ''' Holds a single date line in yyyy-MM-dd form, written only after a download and an extraction
    ''' both succeed; it gates the once-a-day check in ThreadADFileDownload.
    ''' </summary>
    Shared ADZipControl As String = AppPath & "ADZipControl.DB"

    '创建线程下载广告文件
    Public Shared Sub ThreadADFileDownload()
        ' Any failure while reading or parsing the control file is swallowed, so a missing or
        ' unreadable date leads to a new download.
        Dim OneFileDir As New FileDir
        Try
            If OneFileDir.IsExistFile(ADZipControl) Then
                Dim DownDate As String = ""
                ' FileStreamReader returns an empty string on failure, which makes Date.Parse
                ' throw and drops into the empty catch.
                DownDate = FileOperate.FileStreamReader(ADZipControl)
                DownDate = Date.Parse(DownDate)
                Dim dDate As Date = Format(CDate(DownDate), "yyyy-MM-dd")
                Dim NowDate As Date = Now
                Dim NewDate As Date = Format(NowDate.Date, "yyyy-MM-dd")
                ' Both values are reduced to midnight of their day, so this compares calendar days
                ' only: a stamp written earlier today returns without starting a thread.
                If dDate = NewDate Then
                    Exit Sub
                End If
            End If
        Catch ex As Exception

        End Try
        '启动线程，每天只下载一次
        Dim OneThread As New Thread(AddressOf PubAD.ADFileDownload)
        ' This pause blocks the calling thread for one second before the worker starts; the
        ' download itself then runs on the new thread.
        System.Threading.Thread.Sleep(1000)
        OneThread.Start()
    End Sub


    '获取本地广告图片数据
    '返回广告数据列表
    Public Shared Function GetADImageFile() As List(Of RalmevelAD_Entity)
        ' The result is never Nothing: callers get an empty list when the XML file is missing,
        ' empty or unparseable.
        Dim MyADs As New List(Of RalmevelAD_Entity)
        Dim OneFileDir As New FileDir
        Try

            If OneFileDir.IsExistFile(ADXmlFile) = False Then
                '不存在
                Return MyADs
            End If
            Dim ReturnXmlString As String = ""
            ReturnXmlString = FileOperate.FileStreamReader(ADXmlFile)
            If ReturnXmlString = "" Then
                Return MyADs
            End If
            Dim MyAds_XML As New List(Of RalmevelAD_Entity)
            ' Rows come back in document order, each with the text fields filled and no image yet.
            MyAds_XML = PubResponseXmlToEntity(ReturnXmlString)

            Dim OneAD As New RalmevelAD_Entity
            If MyAds_XML.Count >= 1 Then
                Dim index As Integer
                For index = 0 To MyAds_XML.Count - 1
                    OneAD = MyAds_XML(index)
                    ' ImgName is taken as a file name relative to the ad folder, so an item whose
                    ' image was not in the archive is simply skipped.
                    Dim MyImageFile As String = ADDir & "\" & OneAD.ImgName
                    If OneFileDir.IsExistFile(MyImageFile) Then
                        '文件存在
                        Try
                            ' The image bytes are copied into memory first, so the bitmap keeps a
                            ' memory stream and the file on disk is not held open.
                            Dim stream As Stream = FileOperate.FileToStream(MyImageFile)
                            OneAD.OneImage = New Bitmap(stream)
                            ' Only ads whose image decodes are added, so the returned list can be
                            ' shorter than the XML list but keeps its order.
                            MyADs.Add(OneAD)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        Return MyADs
    End Function

    '广告文件下载
    Private Shared Sub ADFileDownload()
        Dim OnReturn As Boolean = False
        Dim OneFileDir As New FileDir
        ' Each step must succeed before the next one runs: download, then extract, then stamp. A
        ' failure at any point leaves the old stamp in place, so the next call tries again.
        OnReturn = PubAD.OneADFileDownload(ADZipUrl, ADZip)
        If OnReturn = False Then
            Exit Sub
        End If
        OnReturn = Zip.ZipExtract(ADZip, ADDir)
        If OnReturn = False Then
            Exit Sub
        End If
        Dim ReturnDate As String = ""
        ReturnDate = Format(Now, "yyyy-MM-dd")
        ' The old stamp is deleted first because WriteFile appends; without this the file would
        ' collect one line per download.
        If OneFileDir.IsExistFile(ADZipControl) Then
            OneFileDir.DelFile(ADZipControl)
        End If
        FileOperate.WriteFile(ADZipControl, ReturnDate)

    End Sub
    '单个文件下载封装
    Private Shared Function OneADFileDownload(ByVal UrlFile As String, ByVal LocalFile As String) As Boolean
        Dim OnReturn As Boolean = False
        Dim MyWeb As New HttpProc
        Dim OneFileDir As New FileDir
        ' Returns False without touching the disk when the ping host does not answer or the remote
        ' file is reported missing, so an existing archive survives being offline.
        OnReturn = MyWeb.PingUrlBaidu()
        If OnReturn = False Then
            Return OnReturn
        End If
        ' UrlIsExist issues a HEAD request before the real GET.
        OnReturn = MyWeb.UrlIsExist(UrlFile)
        If OnReturn = False Then
            Return OnReturn
        End If
        '创建文件夹
        If OneFileDir.IsExistDir(ADDir) = False Then
            OneFileDir.FolderCreate(ADDir)
        End If
        '准备下载文件，如果本地存在压缩文件，先删除
        If OneFileDir.IsExistFile(LocalFile) Then
            OneFileDir.DelFile(LocalFile)
        End If

        OnReturn = MyWeb.DownloadFile(UrlFile, LocalFile)
        If OnReturn = False Then
            Return OnReturn
        End If
        OnReturn = True
        Return OnReturn

    End Function
    '解析广告内容
    Private Shared Function PubResponseXmlToEntity(ByVal XmlString As String) As List(Of RalmevelAD_Entity)
        Dim MyADs As New List(Of RalmevelAD_Entity)
        Dim ADDataSet As New DataSet
        Dim dt As New DataTable
        ' Returns Nothing when the text is not readable XML; the DataSet infers its tables from
        ' the element structure.
        ADDataSet = PubXml.ConvertXMLToDataSet(XmlString)

        If ADDataSet Is Nothing Then
            Return MyADs
        End If
        Try
            ' Rows are read only when inference produced exactly one table and that table is named
            ' item; in every other shape the default empty table is kept or the lookup yields
            ' Nothing.
            If ADDataSet.Tables.Count = 1 Then
                dt = ADDataSet.Tables.Item("item")
            End If
            '成功
            If dt Is Nothing Or dt.Rows.Count <= 0 Then
                Return MyADs
            End If
            Dim RowCount As Integer = dt.Rows.Count
            Dim index As Integer
            For index = 0 To RowCount - 1
                Dim ImportData As New RalmevelAD_Entity

                Dim OneRow As DataRow = dt.Rows(index)

                ' A missing cell value arrives as DBNull rather than Nothing, and its ToString
                ' gives an empty string, so the field stays empty. A missing column throws
                ' instead, and the catch returns the rows collected so far.
                If Not OneRow("ImgUrl") Is Nothing Then
                    ImportData.ImgUrl = OneRow("ImgUrl").ToString
                End If

                If Not OneRow("ImgName") Is Nothing Then
                    ImportData.ImgName = OneRow("ImgName").ToString
                End If
                If Not OneRow("LinkUrl") Is Nothing Then
                    ' The XML column is LinkUrl, but it is stored in the entity's ImgLinkUrl
                    ' property.
                    ImportData.ImgLinkUrl = OneRow("LinkUrl").ToString
                End If

                MyADs.Add(ImportData)
            Next
        Catch ex As Exception

        End Try
        Return MyADs

    End Function


End Class

Public Class FileDir
    '遍历文件 注意是遍历 DirPath文件夹下面的所有文件，不遍历子文件夹中的文件（包括这下面是否还有子文件夹）
    Private Function GetTraverseFiles(ByVal DirPath As String, ByVal Search As String) As ArrayList
        ' Returns only the names, not full paths, of files directly in DirPath that match the
        ' pattern, sorted alphabetically.
        Dim PicArray As New ArrayList
        Dim theDir As New DirectoryInfo(DirPath) '//当前目录
        Dim NextFile As FileInfo '//当前目录下的文件
        For Each NextFile In theDir.GetFiles(Search)
            PicArray.Add(NextFile.Name)
        Next
        PicArray.Sort()
        Return PicArray
    End Function
    '判断文件是否存在
    Public Function IsExistFile(ByVal FilePath As String) As Boolean
        Return File.Exists(FilePath)
    End Function
    '复制文件
    Public Shared Function CopyFile(ByVal SourceFile As String, ByVal FilePath As String) As Boolean
        ' No overwrite flag is passed, so an existing target raises an exception to the caller;
        ' True is returned only when the copy completes.
        File.Copy(SourceFile, FilePath)
        Return True
    End Function
    '判断文件夹是否存在
    Public Function IsExistDir(ByVal DirPath As String) As Boolean
        Return Directory.Exists(DirPath)
    End Function
    '建立文件目录
    Public Sub FolderCreate(ByVal Path As String)
        If Directory.Exists(Path) = False Then
            Directory.CreateDirectory(Path)
        End If
    End Sub
    '删除文件夹下的文件
    Public Sub DelDirFile(ByVal DirPath As String, ByVal SonDir As Boolean)
        Try
            Dim fileOrFolder As String()
            ' Only files are deleted; folders, including those cleared when SonDir is True, stay
            ' in place. With SonDir False, files inside subfolders are left untouched.
            fileOrFolder = Directory.GetFileSystemEntries(DirPath)
            For Each FileOrDir As String In fileOrFolder
                If Directory.Exists(FileOrDir) Then
                    If SonDir = True Then
                        '包括子文件夹
                        DelDirFile(FileOrDir, True)
                    End If
                Else
                    DelFile(FileOrDir)
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub
    '删除文件file
    Public Sub DelFile(ByVal FilePath As String)
        Try
            ' Errors such as a locked file are swallowed, so callers cannot tell whether the
            ' delete happened.
            File.Delete(FilePath)
        Catch ex As Exception

        End Try

    End Sub

End Class
Public Class FileOperate
    Public Shared Function FileStreamReader(ByVal FilePath As String) As String
        Dim MyStringReturn As String = ""
        Try
            ' Returns an empty string on any error, for example a missing file, so an empty result
            ' does not separate an empty file from a failed read.
            Dim fReadStream As Stream = New FileStream(FilePath, FileMode.Open)
            Dim contents As New StreamReader(fReadStream, Encoding.UTF8, False)
            MyStringReturn = contents.ReadToEnd()
            contents.Close()
            fReadStream.Close()
        Catch ex As Exception
        End Try
        Return MyStringReturn
    End Function
    '文件转变为流
    Public Shared Function FileToStream(ByVal FileName As String) As MemoryStream
        ' The whole file is loaded with one Read into a buffer sized from its length, and the
        ' handle is closed before the memory stream is returned.
        Dim fs As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim bytes As Byte() = New Byte(fs.Length - 1) {}
        fs.Read(bytes, 0, bytes.Length)
        fs.Close()
        Dim ms As New MemoryStream(bytes)
        Return ms
    End Function

    '写入文件内容
    Public Shared Sub WriteFile(ByVal Path As String, ByVal Strings As String)

        If Not System.IO.File.Exists(Path) Then
            Dim f As FileStream = File.Create(Path)
            f.Close()
            f.Dispose()
        End If

        ' The True argument opens the file in append mode, and WriteLine adds a newline after the
        ' text.
        Dim MyStreamWriter As New StreamWriter(Path, True, System.Text.Encoding.UTF8)
        MyStreamWriter.WriteLine(Strings)
        MyStreamWriter.Close()
        MyStreamWriter.Dispose()

    End Sub
    '建立文件
    Public Shared Sub FileCreate(ByVal Path As String)
        Dim Myfile As New System.IO.FileInfo(Path)
        If Myfile.Exists = True Then
            Exit Sub
        Else
            Dim MyStream As System.IO.FileStream = Myfile.Create()
            MyStream.Close()
        End If
    End Sub
End Class

Public Class HttpProc
    Private WithEvents myWebclient As WebClient


    '检测网络连通
    Public Function PingUrlBaidu() As Boolean
        Dim ReturnV As Boolean = False
        Dim myPing As New System.Net.NetworkInformation.Ping
        Try
            ' The target host comes from application settings; any exception, such as an unknown
            ' host, counts as unreachable.
            Dim MyReply As System.Net.NetworkInformation.PingReply = myPing.Send(My.Settings.PingHost)
            If MyReply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                ReturnV = True
            End If
        Catch ex As Exception
            ReturnV = False
        End Try

        Return ReturnV
    End Function
    '检测远程文件是否存在
    Public Function UrlIsExist(ByVal Url As String) As Boolean
        Dim uri As System.Uri = Nothing
        Try
            uri = New Uri(Url)
        Catch ex As Exception
            Return False
        End Try
        Dim result As Boolean = False
        Dim req As HttpWebRequest = TryCast(HttpWebRequest.Create(uri), HttpWebRequest)
        ' HEAD asks only for headers, so the remote file is not transferred here.
        req.Method = "HEAD"
        Try
            Dim resp As HttpWebResponse = TryCast(req.GetResponse(), HttpWebResponse)
            If resp.StatusCode = HttpStatusCode.OK Then
                result = True
            End If
            resp.Close()
        Catch ex As WebException
            Try
                ' An error response counts as present unless it is 404: for example, a 500 reply
                ' gives True. With no response object, the cast yields Nothing, the property
                ' access throws, and the inner catch decides from the exception status instead.
                result = (TryCast(ex.Response, HttpWebResponse).StatusCode <> HttpStatusCode.NotFound)
            Catch
                result = ex.Status = WebExceptionStatus.Success
            End Try
        End Try
        Return result
    End Function
    '文件下载
    Public Function DownloadFile(ByVal URL As String, ByVal FileName As String) As Boolean
        Dim ReturnValue As Boolean = False
        Dim myResponse As HttpWebResponse = Nothing
        Dim sw As Stream = Nothing
        Try

            '打开网络连接
            Dim myRequest As HttpWebRequest = HttpWebRequest.Create(URL)
            myRequest.Method = "GET"
            ' A 3000 millisecond timeout applies to getting the response; the body is then copied
            ' in 1024-byte chunks until Read returns zero.
            myRequest.Timeout = 3000
            myResponse = myRequest.GetResponse()
            Dim sr As Stream = myResponse.GetResponseStream()

            '建立本地文件
            sw = New FileStream(FileName, FileMode.Create)
            Dim read As Integer
            Dim buffer As Byte() = New Byte(1023) {}
            '开始下载
            read = sr.Read(buffer, 0, buffer.Length)
            While read > 0
                sw.Write(buffer, 0, read)
                read = sr.Read(buffer, 0, buffer.Length)
            End While
            '关闭流
            sw.Close()
            sr.Close()
            myResponse.Close()
            myRequest.Abort()
            ReturnValue = True
        Catch ex As Exception
            ReturnValue = False
        Finally
            If sw IsNot Nothing Then sw.Close()
            If myResponse IsNot Nothing Then myResponse.Close()
        End Try
        Return ReturnValue
    End Function

End Class

Public Class PubXml
    '读取xml内容
    Public Shared Function GetXmlValue(ByVal XmlPath As String, ByVal xName As String) As String
        Dim ReturnValue As String = ""
        Dim xmlDoc As New XmlDocument()
        ' Clearing the resolver stops external entities and DTDs from being fetched while the
        ' document loads.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(XmlPath)
        Dim elem As XmlElement = xmlDoc.DocumentElement
        Dim ParentNodes As XmlNodeList = elem.ChildNodes
        ' Only direct children of the root element are searched, and the first element with a
        ' matching name wins; an empty string is returned when none matches.
        For Each Node As XmlNode In ParentNodes
            '将节点转换为元素，便于得到节点的属性值
            Dim Elem1 As XmlElement = TryCast(Node, XmlElement)
            If Elem1 IsNot Nothing AndAlso Elem1.Name = xName Then
                ReturnValue = Elem1.InnerText
                Exit For
            End If
        Next
        Return ReturnValue
    End Function
    '对Xml的修改
    '参数：Path：Xml绝对路径，Xvalues：Xml中的具体内容，xName：节点名
    '作用：将相对应的xName节点的内容修改为Xvalues中的内容。并进行保存修改后的Xml
    Public Shared Function UpdateXmlValue(ByVal XmlPath As String, ByVal xName As String, ByVal Xvalues As String) As Boolean
        Try
            Dim xmlDoc As New XmlDocument()
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(XmlPath)
            Dim elem As XmlElement = xmlDoc.DocumentElement
            Dim ParentNodes As XmlNodeList = elem.ChildNodes
            For Each Node As XmlNode In ParentNodes
                '将节点转换为元素，便于得到节点的属性值
                Dim Elem1 As XmlElement = TryCast(Node, XmlElement)
                If Elem1 IsNot Nothing AndAlso Elem1.Name = xName Then
                    '设置元素的文本值
                    Elem1.InnerText = Xvalues
                    Exit For
                End If
            Next
            ' The document is saved even when no element matched, and True is returned as long as
            ' loading and saving raise no exception.
            xmlDoc.Save(XmlPath)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '从Xml数据读入
    Public Shared Function DeserializeFromXmlData(ByVal XmlData As String, ByVal Type As Type) As Object
        Dim ReturnValue As Object = Nothing
        Dim TR As TextReader = Nothing
        TR = New StringReader(XmlData)
        Dim Ser As New System.Xml.Serialization.XmlSerializer(Type)
        ' Exceptions from a mismatched type or bad XML reach the caller, because this method has
        ' no handler.
        ReturnValue = Ser.Deserialize(TR)
        Return ReturnValue
    End Function

    '从Xml文件读入
    Public Shared Function DeserializeFromXml(ByVal XmlFile As String, ByVal Type As Type) As Object
        Dim ReturnValue As Object = Nothing
        ' Returns Nothing when the file does not exist; the reader is disposed even if
        ' deserialization throws.
        If File.Exists(XmlFile) Then
            Dim TR As StreamReader = New StreamReader(XmlFile)
            Try
                Dim Ser As New System.Xml.Serialization.XmlSerializer(Type)
                ReturnValue = Ser.Deserialize(TR)
            Finally
                If TR IsNot Nothing Then
                    TR.Dispose()
                End If
            End Try
        End If
        Return ReturnValue
    End Function
    '将content 转换为dataset，里面可以包含多个IList ，这里根据实际需要进行处理
    Public Shared Function ConvertXMLToDataSet(ByVal XmlData As String) As DataSet
        Dim sr As StringReader = Nothing
        Dim xmlReader As XmlTextReader = Nothing
        Try
            Dim MyReturnDataset As New DataSet()
            sr = New System.IO.StringReader(XmlData)
            xmlReader = New System.Xml.XmlTextReader(sr)
            xmlReader.XmlResolver = Nothing
            MyReturnDataset.ReadXml(xmlReader)
            Return MyReturnDataset
        Catch ex As Exception
            ' Nothing signals a parse failure, and PubResponseXmlToEntity checks for it before
            ' use.
            Return Nothing
        Finally
            If Not (xmlReader Is Nothing) Then
                xmlReader.Close()
            End If
        End Try
    End Function

End Class


Public Class Zip
    '解压文件
    '解压文件目录ZipFiles=服务器上的文件路径
    '解压到目录UnpackDirectory=解压到客户端的文件路径
    Public Shared Function ZipExtract(ByVal ZipFiles As String, ByVal UnpackDirectory As String) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Using zipToExtract As ZipFile = ZipFile.Read(ZipFiles)
                Dim e As ZipEntry
                For Each e In zipToExtract
                    ' Entries that would resolve outside the target folder are skipped rather than
                    ' extracted. Existing files are overwritten, and any error makes the whole
                    ' call return False.
                    If IsInsideDirectory(UnpackDirectory, e.FileName) Then
                        e.Extract(UnpackDirectory, ExtractExistingFileAction.OverwriteSilently)
                    End If
                Next e

            End Using
            ReturnValue = True
        Catch ex As Exception
        End Try
        Return ReturnValue
    End Function
    '判断压缩包内的文件名解压后是否位于解压目录之内
    Private Shared Function IsInsideDirectory(ByVal BaseDir As String, ByVal EntryName As String) As Boolean
        Try
            ' A trailing separator is forced onto the base, so a sibling such as RalmevelAD2
            ' cannot pass the prefix test against RalmevelAD.
            Dim BasePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(BaseDir), ".", BaseDir)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim TargetPath As String = Path.GetFullPath(Path.Combine(BasePath, EntryName))
            ' For example, with base C:\App\RalmevelAD\ the entry ..\x.dll resolves to
            ' C:\App\x.dll, which fails this case-insensitive prefix test; a path that cannot be
            ' resolved also yields False.
            Return TargetPath.StartsWith(BasePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    '压缩文件
    Private Sub ZipPackage(ByVal FileList As ArrayList, ByVal ZipFiles As String)
        Dim i As Integer = 0

        ' An empty list creates no archive at all. Each listed path is added by AddFile and the
        ' archive is written once, at the end.
        If FileList.Count = 0 Then
            '集合为空
            Exit Sub
        End If
        Using NewZip As New ZipFile()
            For i = 0 To FileList.Count - 1
                '将文件加入到zip中
                NewZip.AddFile(FileList.Item(i).ToString)
            Next
            NewZip.Save(ZipFiles)
        End Using

    End Sub
End Class
