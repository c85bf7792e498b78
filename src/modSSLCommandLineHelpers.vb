Imports System.Security.Cryptography.X509Certificates
Imports Ignite.SharpNetSH

Public Module modSSLCommandLineHelpers


    ''' <summary>
    ''' Sets the SSL button image
    ''' </summary>
    ''' <param name="txt">port #</param>
    ''' <param name="btn">button to fill</param>
    ''' <param name="tt">tooltip to fill</param>
    Public Sub CheckSSLPortAndSetButtonInfo(ByVal txt As String, ByVal btn As Button, ByVal tt As ToolTip)
        ' The lock image is set whether or not a binding exists; the tooltip is filled only when
        ' one is found. If the lookup never sets sn, it stays 0, which
        ' GetToolTipTextForCertificate treats as the personal (My) store.
        btn.Image = My.Resources.lock
        Dim sn As StoreName, sHash As String = ""
        If SeeIfSSLPortIsBound(txt, sn, sHash) Then tt.SetToolTip(btn, GetToolTipTextForCertificate(sn, sHash))
    End Sub


    ''' <summary>
    ''' See if a port is already bound to an SSL connection
    ''' </summary>
    ''' <param name="sPort">port number in string format</param>
    ''' <param name="storename">PFX store if found</param>
    ''' <param name="certhash">PFX Certificate hash</param>
    Public Function SeeIfSSLPortIsBound(sPort As String, ByRef storename As System.Security.Cryptography.X509Certificates.StoreName, ByRef certhash As String) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim response As StandardResponse = New NetSH(New CommandLineHarness()).Http.Show.SSLCert("0.0.0.0:" & sPort, Nothing)
            ' A binding counts as found only if netsh exited normally with code 0 and returned at
            ' least one entry. The failure branch leaves both ByRef outputs as they were, and any
            ' exception returns False.
            If (Not response Is Nothing AndAlso response.IsNormalExit = True AndAlso response.ExitCode = 0 AndAlso Not response.ResponseObject Is Nothing AndAlso response.ResponseObject.Count > 0) Then
                'we have something.
                Dim oCert As Object = response.ResponseObject(0)
                ' The store name reported by netsh is matched against StoreName member names,
                ' ignoring case and surrounding spaces. If no member matches, storename keeps the
                ' caller's value but the function still returns True.
                For Each s As StoreName In System.Enum.GetValues(GetType(StoreName))
                    If (oCert.CertificateStoreName.ToString().Trim().ToUpper() = s.ToString().Trim().ToUpper()) Then
                        storename = s
                        Exit For
                    End If
                Next
                certhash = oCert.CertificateHash
                bReturnValue = True
            Else
                'something is messed up.
            End If
        Catch ex As Exception

            bReturnValue = False
        End Try
        Return bReturnValue

    End Function

    ''' <summary>
    ''' Try to bind the SSL Certificate for the configured Port with cert info
    ''' </summary>
    ''' <param name="sPort">port to be enabled for SSL</param>
    ''' <param name="sl">StoreLocation of cert</param>
    ''' <param name="sn">StoreName of Cert</param>
    ''' <param name="searchType">Search For type of cert</param>
    ''' <param name="searchValue">Value to search for type</param>
    ''' <returns>True if cert is already configured and filled out, false otherwise</returns>
    Public Function SetupSSLFunctionsFromCommandLine(ByVal sPort As String, _
                                                     ByRef sl As System.Security.Cryptography.X509Certificates.StoreLocation, _
                                                     ByRef sn As System.Security.Cryptography.X509Certificates.StoreName, _
                                                     ByRef searchType As System.Security.Cryptography.X509Certificates.X509FindType, _
                                                     ByRef searchValue As String) As Boolean

        Dim bReturnValue As Boolean = False
        Try

            Dim response As StandardResponse = New NetSH(New CommandLineHarness()).Http.Show.SSLCert("0.0.0.0:" & sPort, Nothing)

            Dim bFound As Boolean = False
            ' Unlike SeeIfSSLPortIsBound, True here also requires the store name to match a
            ' StoreName member. Only then are searchType set to a thumbprint search and
            ' searchValue set to the bound hash, ready for an X509Store Find call.
            If (Not response Is Nothing AndAlso response.IsNormalExit = True AndAlso response.ExitCode = 0) Then
                'we have something.
                Dim oCert As Object = response.ResponseObject(0)
                For Each s As StoreName In System.Enum.GetValues(GetType(StoreName))
                    If (oCert.CertificateStoreName.ToString().Trim().ToUpper() = s.ToString().Trim().ToUpper()) Then
                        sn = s
                        bFound = True
                        Exit For
                    End If

                Next
                If (bFound) Then
                    searchType = System.Security.Cryptography.X509Certificates.X509FindType.FindByThumbprint
                    searchValue = oCert.CertificateHash
                    bReturnValue = True
                End If
            End If
        Catch ex As Exception

            bReturnValue = False
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Setup SSL port with provided cert
    ''' </summary>
    ''' <param name="sPort">port number in string format</param>
    ''' <param name="cert">X509Certificate2 for SSL connection</param>
    ''' <param name="sn">StoreName of cert</param>
    ''' <param name="bClipboard">should cmd line be sent to clipboard?</param>
    ''' <param name="sErr">reference for any errors</param>
    ''' <returns>true if bound</returns>
    Public Function SetupSSLForPortWithCert(ByVal sPort As String, cert As X509Certificate2, ByVal sn As StoreName, ByVal bClipboard As Boolean, ByRef sErr As String) As Boolean
        Dim bReturnValue As Boolean = False
        Dim iPort As Integer = 0
        ' A port that does not parse as an Integer, or a missing certificate, returns False
        ' without running netsh and without touching sErr.
        If (Not Integer.TryParse(sPort, iPort)) Then
            Return False
        End If

        If (cert Is Nothing) Then
            Return False
        End If

        bReturnValue = True

        Dim sAppID As String = ""
        ' The app id passed to netsh is this assembly's GuidAttribute value in lower case; the
        ' same string, wrapped in braces, goes into the fallback command line below.
        sAppID = CType(System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Runtime.InteropServices.GuidAttribute), False)(0), System.Runtime.InteropServices.GuidAttribute).Value.ToString().ToLower()

        Try
            Dim n As NetSH = New NetSH(New CommandLineHarness())
            ' Any existing binding on the port is deleted first so that the add below does not
            ' meet an earlier certificate. The delete result is discarded, so a port with no
            ' binding is not treated as an error.
            Dim d As StandardResponse = n.Http.Delete.SSLCert("0.0.0.0:" & sPort, Nothing)

            d = n.Http.Add.SSLCert("0.0.0.0:" & sPort, Nothing, cert.Thumbprint, sn.ToString(), Nothing, Nothing, New System.Guid(sAppID))
            ' Success needs a response that exited normally with code 0. Netsh's own text is kept
            ' in sErr only when a response exists.
            If ((Not d Is Nothing) AndAlso d.IsNormalExit = True AndAlso (d.ExitCode = 0)) Then
                bReturnValue = True
            Else
                If (Not d Is Nothing) Then
                    sErr = "Error was: " + d.Response + vbCrLf
                End If
                bReturnValue = False
            End If
        Catch ex As Exception
            sErr = "Error was: " + ex.Message + vbCrLf
            bReturnValue = False
        End Try
        ' On failure, sErr is rebuilt to explain the manual route. Both commands are joined with '
        ' & ' so that cmd runs the delete and then the add from a single paste. Any message
        ' already in sErr is kept in the middle of the new text.
        If (Not bReturnValue) Then

            Dim sCmdLine As String = ""
            sCmdLine += """C:\Windows\System32\netsh.exe"" http delete sslcert 0.0.0.0:" & sPort & " & "
            sCmdLine += """C:\Windows\System32\netsh.exe"" http add sslcert ipport=0.0.0.0:" & sPort & " certhash=" & cert.Thumbprint & " appid={" & sAppID & "} certstorename=" & sn.ToString() & vbCrLf

            sErr = "Automatically setting ssl cert failed. " + vbCrLf + sErr + "Open a new administrator command prompt." + vbCrLf + "Paste with Right Click, or Menu -> Edit -> Paste" + vbCrLf + sCmdLine + vbCrLf + "You should see 'SSL Certificate successfully added'"
            If (bClipboard) Then
                ' Only the command line, not the explanation, goes to the clipboard.
                System.Windows.Forms.Clipboard.SetText(sCmdLine)
            End If
        End If
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Get cert info for tooltip for cert button
    ''' </summary>
    ''' <param name="sn">StoreName where certificate is from</param>
    ''' <param name="sHash">Certificate Hash (From network binding maybe?)</param>
    ''' <returns>String for a tooltip prop</returns>
    Public Function GetToolTipTextForCertificate(ByVal sn As StoreName, ByVal sHash As String) As String

        Dim sReturnValue As String = ""
        Try

            ' 0 is not a member of StoreName, so an unset store name from the port lookup falls
            ' back to the personal store.
            If (sn = 0) Then
                sn = StoreName.My
            End If
            Dim store As New X509Store(sn, StoreLocation.LocalMachine)
            store.Open(OpenFlags.[ReadOnly])
            Dim col As X509CertificateCollection = Nothing
            Try
                ' validOnly is False, so expired or untrusted certificates are still found; their
                ' trust state is reported through Verify() below.
                col = store.Certificates.Find(X509FindType.FindByThumbprint, sHash, False)

                If (col Is Nothing OrElse col.Count = 0) Then
                    sReturnValue = "Certificate not found in Local Machine Store."
                Else

                    Dim sOut As String = ""
                    Dim c2 As X509Certificate2
                    ' Only the first match is described.
                    c2 = col.Item(0)
                    Dim rawdata As Byte() = c2.RawData
                    sOut = sOut + String.Format("Subject: {0}{1}", c2.Subject, Environment.NewLine)
                    sOut = sOut + String.Format("Issuer: {0}{1}", c2.Issuer, Environment.NewLine)
                    sOut = sOut + String.Format("Thumbprint: {0}{1}", c2.Thumbprint, Environment.NewLine)
                    sOut = sOut + String.Format("Friendly Name: {0}{1}", c2.FriendlyName, Environment.NewLine)
                    sOut = sOut + String.Format("Certificate Verified?: {0}{1}", c2.Verify(), Environment.NewLine)
                    sOut = sOut + String.Format("Simple Name: {0}{1}", c2.GetNameInfo(X509NameType.SimpleName, True), Environment.NewLine)
                    sOut = sOut + String.Format("Signature Algorithm: {0}{1}", c2.SignatureAlgorithm.FriendlyName, Environment.NewLine)
                    sOut = sOut + String.Format("Certificate Archived?: {0}{1}", c2.Archived, Environment.NewLine)
                    sOut = sOut + String.Format("Length of Raw Data: {0}{1}", c2.RawData.Length, Environment.NewLine)
                    sReturnValue = "Certificate Info Found" + vbCrLf + sOut
                End If
            Catch ex As Exception
                ' An error while reading the certificate yields an empty tooltip. An error while
                ' opening the store reaches the outer handler and yields an error message instead.
                ' The Finally closes the store after both success and inner failure.
                Return ""
            Finally
                If (Not store Is Nothing) Then
                    store.Close()
                End If

            End Try
        Catch ex As Exception
            sReturnValue = "Error Getting Cert Info: " + ex.Message
        End Try

        Return sReturnValue
    End Function


End Module
