' Stand-in for Windows' netsh program and its HTTP SSL certificate binding table, which can't run
' here. The bindings live in this process only; no process is started. Only the members that
' Ralvaria.Forms calls are here.
Namespace Ignite.SharpNetSH

    ''' <summary>
    ''' Marks where a real netsh would be run. Nothing is run through it.
    ''' </summary>
    Public Class CommandLineHarness
    End Class

    Public Class NetSH
        ''' <summary>
        ''' The harness argument is ignored, so every NetSH instance works on the one process-wide
        ''' binding table.
        ''' </summary>
        Public Sub New(harness As CommandLineHarness)
        End Sub

        Public ReadOnly Property Http As New HttpAction()
    End Class

    Public Class HttpAction
        Public ReadOnly Property Show As New ShowAction()
        Public ReadOnly Property Add As New AddAction()
        Public ReadOnly Property Delete As New DeleteAction()
    End Class

    ''' <summary>
    ''' One ip:port to certificate binding.
    ''' </summary>
    Public Class SslCertBinding
        Public Property IpPort As String
        Public Property CertificateHash As String
        Public Property CertificateStoreName As String
        Public Property AppId As Guid

        Public Overrides Function ToString() As String
            Return "    IP:port                      : " & IpPort & vbCrLf &
                   "    Certificate Hash             : " & CertificateHash & vbCrLf &
                   "    Application ID               : {" & AppId.ToString() & "}" & vbCrLf &
                   "    Certificate Store Name       : " & CertificateStoreName & vbCrLf
        End Function
    End Class

    Public Class StandardResponse
        Public Property IsNormalExit As Boolean = True
        Public Property ExitCode As Integer
        Public Property Response As String = ""
        Public Property ResponseObject As New List(Of SslCertBinding)

        Friend Shared Function Failed(message As String) As StandardResponse
            Return New StandardResponse With {.ExitCode = 1, .Response = message & vbCrLf}
        End Function
    End Class

    ''' <summary>
    ''' The binding table, keyed by ip:port without regard to case, shared by the whole process.
    ''' </summary>
    Friend Module BindingTable
        Friend ReadOnly Bindings As New Dictionary(Of String, SslCertBinding)(StringComparer.OrdinalIgnoreCase)
    End Module

    Public Class ShowAction
        ''' <summary>
        ''' hostnamePort is ignored in this stub, so only ip:port bindings can be shown, whereas
        ''' netsh can also show a hostname:port binding.
        ''' </summary>
        Public Function SSLCert(ipPort As String, Optional hostnamePort As String = Nothing) As StandardResponse
            Dim result As New StandardResponse With {.Response = "SSL Certificate bindings:" & vbCrLf & "-------------------------" & vbCrLf}
            SyncLock Bindings
                Dim binding As SslCertBinding = Nothing
                If Bindings.TryGetValue(ipPort, binding) Then
                    result.ResponseObject.Add(binding)
                    result.Response &= binding.ToString()
                End If
            End SyncLock
            Return result
        End Function
    End Class

    Public Class DeleteAction
        ''' <summary>
        ''' hostnamePort is ignored here too, so only an ip:port binding can be deleted.
        ''' </summary>
        Public Function SSLCert(ipPort As String, Optional hostnamePort As String = Nothing) As StandardResponse
            SyncLock Bindings
                If Not Bindings.Remove(ipPort) Then
                    Return StandardResponse.Failed("SSL Certificate deletion failed, Error: 2 The system cannot find the file specified.")
                End If
            End SyncLock
            Return New StandardResponse With {.Response = "SSL Certificate successfully deleted" & vbCrLf}
        End Function
    End Class

    Public Class AddAction
        ''' <summary>
        ''' hostnamePort and both CTL arguments are ignored in this stub, whereas netsh stores the
        ''' CTL settings with the binding.
        ''' </summary>
        Public Function SSLCert(ipPort As String, hostnamePort As String, certHash As String, certStoreName As String,
                                sslCtlIdentifier As String, sslCtlStoreName As String, appId As Guid) As StandardResponse
            If Not StoreHolds(certStoreName, certHash) Then
                Return StandardResponse.Failed("SSL Certificate add failed, Error: 1312 A specified logon session does not exist. It may already have been terminated.")
            End If
            SyncLock Bindings
                If Bindings.ContainsKey(ipPort) Then
                    Return StandardResponse.Failed("SSL Certificate add failed, Error: 183 Cannot create a file when that file already exists.")
                End If
                Bindings.Add(ipPort, New SslCertBinding With {.IpPort = ipPort, .CertificateHash = certHash,
                                                              .CertificateStoreName = certStoreName, .AppId = appId})
            End SyncLock
            Return New StandardResponse With {.Response = "SSL Certificate successfully added" & vbCrLf}
        End Function

        ''' <summary>
        ''' True when the LocalMachine store of that name holds a certificate with that hash.
        ''' </summary>
        Private Shared Function StoreHolds(storeName As String, certHash As String) As Boolean
            If String.IsNullOrEmpty(certHash) Then Return False
            Dim store As New X509Store(If(String.IsNullOrEmpty(storeName), "My", storeName), StoreLocation.LocalMachine)
            Try
                store.Open(OpenFlags.ReadOnly)
                Return store.Certificates.Find(X509FindType.FindByThumbprint, certHash, False).Count > 0
            Catch ex As Exception
                Return False
            Finally
                store.Close()
            End Try
        End Function
    End Class
End Namespace
