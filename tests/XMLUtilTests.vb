Imports System.IO
Imports GPEC
Imports Xunit

Public Class XMLUtilTests

    Private Shared Function Address(ByVal email As String, ByVal usePassword As Integer) As XMLUtil.address_t
        Return New XMLUtil.address_t With {.emailAddress = email, .usePassword = usePassword}
    End Function

    <Fact>
    Public Sub SavedConfigurationLoadsBackWithTheSameValues()
        Dim path As String = IO.Path.GetTempFileName()
        Dim controlCode As String = ""
        Assert.Equal(0, XMLUtil.saveXMLConfig(1, "[PEC]", {Address("zeta@pec.example", 1), Address("alfa@pec.example", 0)}, path, controlCode))
        Assert.NotEqual("", controlCode)

        Dim debug As Integer
        Dim subject As String = ""
        Dim addresses() As XMLUtil.address_t = Nothing
        Assert.Equal(0, XMLUtil.loadXMLConfig(path, debug, subject, addresses, False))
        Assert.Equal(1, debug)
        Assert.Equal("[PEC]", subject)
        Assert.Equal({"alfa@pec.example", "zeta@pec.example"}, addresses.Select(Function(a) a.emailAddress))
        Assert.Equal({0, 1}, addresses.Select(Function(a) a.usePassword))
    End Sub

End Class
