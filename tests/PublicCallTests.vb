''' <summary>
''' Exercises the shared helpers PubXml, FileDir and FileOperate on files in a fresh temp folder:
''' reading and changing one XML element's value, building an object from XML text or a file, and
''' copying, deleting and creating files. A missing file yields False or Nothing instead of an
''' exception.
''' </summary>
Public Class PublicCallTests
    ''' <summary>
    ''' A GUID-named folder for each test instance keeps the tests' files apart.
    ''' </summary>
    Private ReadOnly Temp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    ''' <summary>
    ''' The root element Ad and child ImgName match this class and its public field, which is all
    ''' the deserializer is given through the type.
    ''' </summary>
    Public Class Ad
        Public ImgName As String
    End Class

    <Fact>
    Public Sub XmlValueIsReadAndChanged()
        Dim XmlPath As String = Path.Combine(Temp, "config.xml")
        File.WriteAllText(XmlPath, "<config><Name>old</Name><Port>80</Port></config>")
        Assert.Equal("80", PubXml.GetXmlValue(XmlPath, "Port"))
        Assert.True(PubXml.UpdateXmlValue(XmlPath, "Name", "new"))
        Assert.Equal("new", PubXml.GetXmlValue(XmlPath, "Name"))
        Assert.False(PubXml.UpdateXmlValue(Path.Combine(Temp, "missing.xml"), "Name", "x"))
    End Sub

    <Fact>
    Public Sub ObjectComesFromXmlTextOrFile()
        Dim Xml As String = "<Ad><ImgName>a.png</ImgName></Ad>"
        Assert.Equal("a.png", CType(PubXml.DeserializeFromXmlData(Xml, GetType(Ad)), Ad).ImgName)
        File.WriteAllText(Path.Combine(Temp, "ad.xml"), Xml)
        Assert.Equal("a.png", CType(PubXml.DeserializeFromXml(Path.Combine(Temp, "ad.xml"), GetType(Ad)), Ad).ImgName)
        Assert.Null(PubXml.DeserializeFromXml(Path.Combine(Temp, "missing.xml"), GetType(Ad)))
    End Sub

    <Fact>
    Public Sub FilesAreCopiedDeletedAndCreated()
        Dim Source As String = Path.Combine(Temp, "a.txt")
        File.WriteAllText(Source, "a")
        Assert.True(FileDir.CopyFile(Source, Path.Combine(Temp, "b.txt")))
        Assert.Equal("a", File.ReadAllText(Path.Combine(Temp, "b.txt")))

        Dim SonFile As String = Path.Combine(Directory.CreateDirectory(Path.Combine(Temp, "son")).FullName, "c.txt")
        File.WriteAllText(SonFile, "c")
        Dim OneFileDir As New FileDir
        ' False deletes only the files directly in the folder and keeps the subfolder's file; True
        ' removes that file too.
        OneFileDir.DelDirFile(Temp, False)
        Assert.Empty(Directory.GetFiles(Temp))
        Assert.True(File.Exists(SonFile))
        OneFileDir.DelDirFile(Temp, True)
        Assert.False(File.Exists(SonFile))

        FileOperate.FileCreate(Source)
        Assert.Equal(0L, New FileInfo(Source).Length)
        File.WriteAllText(Source, "kept")
        ' Creating a file that already exists leaves its content untouched.
        FileOperate.FileCreate(Source)
        Assert.Equal("kept", File.ReadAllText(Source))
    End Sub
End Class
