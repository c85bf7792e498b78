Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Public Class SslTests
    ''' <summary>
    ''' A self-signed certificate for the test, added to the LocalMachine "My" store unless bStore is
    ''' False; Dispose takes it out again.
    ''' </summary>
    Private Class TestCertificate
        Implements IDisposable
        Public ReadOnly Cert As X509Certificate2
        Private ReadOnly m_bStored As Boolean

        ''' <summary>
        ''' Builds a self-signed certificate: issuer equals subject, a GUID in the CN keeps it apart
        ''' from others in the store, and it is valid from a day before to a day after now. It is
        ''' made from the signed bytes alone, so it holds no private key.
        ''' </summary>
        Public Sub New(bStore As Boolean)
            Using key As RSA = RSA.Create()
                Dim sName As String = "CN=ralvaria-test-" & Guid.NewGuid().ToString("N")
                Dim builder As New Mono.Security.X509.X509CertificateBuilder(3) With {
                    .SerialNumber = Guid.NewGuid().ToByteArray(), .IssuerName = sName, .SubjectName = sName,
                    .NotBefore = Now.AddDays(-1), .NotAfter = Now.AddDays(1), .SubjectPublicKey = key, .Hash = "SHA256"}
                Cert = New X509Certificate2(builder.Sign(key))
            End Using
            m_bStored = bStore
            If bStore Then UseStore(Sub(s) s.Add(Cert))
        End Sub

        ''' <summary>
        ''' Opens the LocalMachine personal store for writing, runs the action and closes it; adding
        ''' and removing both go through here.
        ''' </summary>
        Private Shared Sub UseStore(act As Action(Of X509Store))
            Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            act(store)
            store.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only a certificate that was added is taken out.
            If m_bStored Then UseStore(Sub(s) s.Remove(Cert))
        End Sub
    End Class

    <Fact>
    Public Sub ACertificateIsBoundToAPortAndReadBack()
        Using tc As New TestCertificate(True), btn As New Button, tt As New ToolTip
            Dim sErr As String = ""
            ' sErr returns the failure text and is shown if the assertion fails.
            Assert.True(SetupSSLForPortWithCert("18443", tc.Cert, StoreName.My, False, sErr), sErr)

            Dim sn As StoreName, sHash As String = ""
            ' The binding's store name and certificate hash come back through the ByRef arguments.
            Assert.True(SeeIfSSLPortIsBound("18443", sn, sHash))
            Assert.Equal(StoreName.My, sn)
            Assert.Equal(tc.Cert.Thumbprint, sHash)

            Dim sl As StoreLocation, findType As X509FindType, sValue As String = ""
            ' Settings for finding the certificate are derived from the binding: search by
            ' thumbprint for the bound hash.
            Assert.True(SetupSSLFunctionsFromCommandLine("18443", sl, sn, findType, sValue))
            Assert.Equal(X509FindType.FindByThumbprint, findType)
            Assert.Equal(tc.Cert.Thumbprint, sValue)

            ' The button gets an image and a tooltip listing subject, issuer and thumbprint.
            CheckSSLPortAndSetButtonInfo("18443", btn, tt)
            Assert.NotNull(btn.Image)
            Assert.Contains("Subject: " & tc.Cert.Subject, tt.GetToolTip(btn))
            Assert.Contains("Issuer: " & tc.Cert.Issuer, tt.GetToolTip(btn))
            Assert.Contains("Thumbprint: " & tc.Cert.Thumbprint, tt.GetToolTip(btn))

            ' Binding again replaces the binding.
            Assert.True(SetupSSLForPortWithCert("18443", tc.Cert, StoreName.My, False, sErr), sErr)
        End Using
    End Sub

    <Fact>
    Public Sub ACertificateNoStoreHoldsGivesTheNetshCommandLine()
        Using tc As New TestCertificate(False)
            Dim sErr As String = ""
            ' The certificate is in no store, so binding fails. sErr then carries the netsh add
            ' and delete commands, and with the fourth argument True the add command is also
            ' expected on the clipboard.
            Assert.False(SetupSSLForPortWithCert("18444", tc.Cert, StoreName.My, True, sErr))
            Dim sAdd As String = "http add sslcert ipport=0.0.0.0:18444 certhash=" & tc.Cert.Thumbprint & " appid={"
            Assert.Contains(sAdd, sErr)
            Assert.Contains("http delete sslcert 0.0.0.0:18444", sErr)
            Assert.Contains(sAdd, Clipboard.GetText())
            Dim sn As StoreName, sHash As String = ""
            Assert.False(SeeIfSSLPortIsBound("18444", sn, sHash))
        End Using
    End Sub

    <Fact>
    Public Sub UnboundPortsAndUnknownCertificatesAreReported()
        Dim sErr As String = ""
        ' A non-numeric port with no certificate fails without an error text.
        Assert.False(SetupSSLForPortWithCert("port", Nothing, StoreName.My, False, sErr))
        Assert.Equal("", sErr)

        ' The ByRef hash is preset so the test shows an unbound port leaves it untouched.
        Dim sn As StoreName = StoreName.Root, sHash As String = "unchanged"
        Assert.False(SeeIfSSLPortIsBound("18445", sn, sHash))
        Assert.Equal("unchanged", sHash)
        Dim sl As StoreLocation, findType As X509FindType, sValue As String = ""
        Assert.False(SetupSSLFunctionsFromCommandLine("18445", sl, sn, findType, sValue))

        Assert.Equal("Certificate not found in Local Machine Store.", GetToolTipTextForCertificate(0, "00112233"))
        Using btn As New Button, tt As New ToolTip
            ' An unbound port still gets an image but an empty tooltip.
            CheckSSLPortAndSetButtonInfo("18445", btn, tt)
            Assert.NotNull(btn.Image)
            Assert.Equal("", tt.GetToolTip(btn))
        End Using
    End Sub
End Class
