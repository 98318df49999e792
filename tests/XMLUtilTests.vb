''' <summary>
''' Checks XMLUtil's configuration files end to end. SavedConfiguration writes a two-address file to
''' a fresh temp path through saveXMLConfig, and the other tests load that file back, change its
''' text with Edited, or validate it against the DTD kept beside the library. The tests pin down
''' loadXMLConfig's return codes: 0 for a good file, 1 for a missing one, 2 for a file that fails
''' the DTD, 4 after an address is changed by hand, and 5 for a file with no closing tag. Addresses
''' saved as zeta then alfa come back as alfa then zeta.
''' </summary>
Public Class XMLUtilTests

    Private Shared Function Address(ByVal email As String, ByVal usePassword As Integer) As XMLUtil.address_t
        Return New XMLUtil.address_t With {.emailAddress = email, .usePassword = usePassword}
    End Function

    ' A subject string with XML's own characters in it.
    Private Const SavedSubject As String = "[PEC] <A&B>"

    ' Saves a configuration with two addresses into a new file and returns its path.
    Private Shared Function SavedConfiguration() As String
        ' GetTempFileName creates an empty file, which the save then fills.
        Dim path As String = IO.Path.GetTempFileName()
        Dim controlCode As String = ""
        Assert.Equal(0, XMLUtil.saveXMLConfig(1, SavedSubject, {Address("zeta@pec.example", 1), Address("alfa@pec.example", 0)}, path, controlCode))
        Assert.NotEqual("", controlCode)
        Return path
    End Function

    ' The saved file with one text replaced.
    Private Shared Function Edited(ByVal path As String, ByVal text As String, ByVal replacement As String) As String
        File.WriteAllText(path, File.ReadAllText(path).Replace(text, replacement))
        Return path
    End Function

    Private Shared Function Load(ByVal path As String, Optional ByVal validate As Boolean = False) As Integer
        Dim debug As Integer
        Dim subject As String = ""
        Dim addresses() As XMLUtil.address_t = Nothing
        Return XMLUtil.loadXMLConfig(path, debug, subject, addresses, validate)
    End Function

    <Fact>
    Public Sub SavedConfigurationLoadsBackWithTheSameValues()
        Dim debug As Integer
        Dim subject As String = ""
        Dim addresses() As XMLUtil.address_t = Nothing
        Assert.Equal(0, XMLUtil.loadXMLConfig(SavedConfiguration(), debug, subject, addresses, False))
        Assert.Equal(1, debug)
        Assert.Equal(SavedSubject, subject)
        Assert.Equal({"alfa@pec.example", "zeta@pec.example"}, addresses.Select(Function(a) a.emailAddress))
        Assert.Equal({0, 1}, addresses.Select(Function(a) a.usePassword))

        ' A configuration without addresses.
        Dim path As String = IO.Path.GetTempFileName()
        ' An empty address array still saves and loads with 0; the literal "" only takes the
        ' control code, which is thrown away.
        Assert.Equal(0, XMLUtil.saveXMLConfig(0, "[PEC]", {}, path, ""))
        Assert.Equal(0, XMLUtil.loadXMLConfig(path, debug, subject, addresses, False))
        Assert.Empty(addresses)
    End Sub

    <Fact>
    Public Sub TheCopyBesideTheLibraryLoadsUnderAnyCase()
        ' A load leaves config.gpec beside GPEC.dll; loading it again, named in capitals as Windows
        ' (and Mono with MONO_IOMAP=all) allows, must not delete it.
        Dim folder As String = Path.GetDirectoryName(GetType(XMLUtil).Assembly.Location)
        Assert.Equal(0, Load(SavedConfiguration()))
        ' The copy left beside the library is named here with a backslash and in capitals, so this
        ' load depends on a file system that ignores case.
        Assert.Equal(0, Load(folder & "\CONFIG.GPEC"))
        Assert.True(File.Exists(Path.Combine(folder, "config.gpec")))
    End Sub

    <Fact>
    Public Sub HandEditedOrBrokenFileIsRefused()
        ' Only the text of an address is changed and the XML stays well formed, yet the load
        ' refuses it with 4.
        Assert.Equal(4, Load(Edited(SavedConfiguration(), "alfa@", "beta@")))
        ' Removing the closing root tag makes the XML malformed, which gives 5 rather than 4.
        Assert.Equal(5, Load(Edited(SavedConfiguration(), "</gpec>", "")))
    End Sub

    <Fact>
    Public Sub ValidationAgainstTheShippedDtd()
        Dim dtd As String = Path.Combine(Path.GetDirectoryName(GetType(XMLUtil).Assembly.Location), "config_gpec.dtd")
        ' The saved file names its DTD by a web address; pointing it at the local copy lets
        ' validation run without a network.
        Dim valid As String = Edited(SavedConfiguration(), "http://www.configvendor.example/download/gpec/config_gpec.dtd", dtd)
        Assert.Equal(0, Load(valid, validate:=True))
        ' Without the debug element the file is still well formed but fails the DTD, giving 2.
        Assert.Equal(2, Load(Edited(valid, "<debug>1</debug>", ""), validate:=True))
    End Sub

    <Fact>
    Public Sub XML2DataSetReadsAFileOrGivesOne()
        Dim dataSet As New DataSet
        Assert.Equal(0, XMLUtil.XML2DataSet(dataSet, SavedConfiguration()))
        Assert.Equal(2, dataSet.Tables("address").Rows.Count)
        ' A file that does not exist gives 1, the same code loadXMLConfig returns for it.
        Assert.Equal(1, XMLUtil.XML2DataSet(New DataSet, Path.Combine(Path.GetTempPath(), "missing.gpec")))
    End Sub

    <Fact>
    Public Sub FailedLoadAppendsALineToTheLog()
        Dim logPath As String = Path.GetTempFileName()
        ' The log path is reset in Finally, so later failures in other tests are not appended to
        ' this file.
        XMLUtil.setLogPath(logPath)
        Try
            Assert.Equal(1, Load(Path.Combine(Path.GetTempPath(), "missing.gpec")))
        Finally
            XMLUtil.setLogPath("")
        End Try
        Assert.Contains("XMLUtil:loadXMLConfig", File.ReadAllText(logPath))
    End Sub

End Class
