Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Public Class NetworkTests
    <Fact>
    Public Sub FirstAddressOfEachIpEnabledAdapterIsListed()
        Dim n As Integer
        ' The count comes back through n and must match the list; g_lsIPs is checked after the
        ' call and must equal GetIPs.
        Dim sList As String = getStringListOfIPs(",", n)
        Assert.Contains("127.0.0.1", sList.Split(","c))
        Assert.Equal(n, sList.Split(","c).Length)
        Assert.Equal(GetIPs(), g_lsIPs)
        Assert.Equal(n, g_lsIPs.Count)
    End Sub

    <Fact>
    Public Sub DelimitersAreTrimmedFromTheEnds()
        ' The default delimiter is vbNewLine, with none left at the end.
        Dim sList As String = getStringListOfIPs()
        Assert.False(sList.EndsWith(vbLf) OrElse sList.EndsWith(vbCr))
        Assert.Equal(String.Join(vbNewLine, GetIPs()), sList)
        Assert.False(getStringListOfIPs("|").EndsWith("|"))
    End Sub
End Class
