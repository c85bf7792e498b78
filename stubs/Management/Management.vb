' Stand-in for WMI, Windows' own management service, which Mono does not implement. It answers
' "SELECT * FROM Win32_NetworkAdapterConfiguration" from this machine's network interfaces. Only
' the members that Ralvaria.Forms calls are here.
Namespace System.Management

    ''' <summary>
    ''' A query on any class but Win32_NetworkAdapterConfiguration throws NotSupportedException in
    ''' this stub, unlike WMI, which answers queries on all of its classes.
    ''' </summary>
    Public Class ManagementObjectSearcher
        Private ReadOnly m_query As String

        Public Sub New(queryString As String)
            m_query = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim words() As String = m_query.Split(New Char() {" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            Dim iFrom As Integer = Array.FindIndex(words, Function(w) w.Equals("FROM", StringComparison.OrdinalIgnoreCase))
            If iFrom < 0 OrElse iFrom = words.Length - 1 OrElse
                    Not words(iFrom + 1).Equals("Win32_NetworkAdapterConfiguration", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Only Win32_NetworkAdapterConfiguration is answered: " & m_query)
            End If
            Dim adapters As New List(Of ManagementObject)
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                adapters.Add(AdapterConfiguration(nic))
            Next
            Return New ManagementObjectCollection(adapters)
        End Function

        ''' <summary>
        ''' IPv4 addresses come before IPv6 ones; an IPv4 subnet is a mask, an IPv6 one a prefix length.
        ''' </summary>
        Private Shared Function AdapterConfiguration(nic As NetworkInterface) As ManagementObject
            Dim addresses As New List(Of String)
            Dim subnets As New List(Of String)
            Dim unicast As UnicastIPAddressInformationCollection = nic.GetIPProperties().UnicastAddresses
            For Each family As AddressFamily In {AddressFamily.InterNetwork, AddressFamily.InterNetworkV6}
                For Each ua As UnicastIPAddressInformation In unicast
                    If ua.Address.AddressFamily = family Then
                        addresses.Add(ua.Address.ToString())
                        subnets.Add(If(family = AddressFamily.InterNetwork, ua.IPv4Mask.ToString(), Ipv6PrefixLength(ua.Address)))
                    End If
                Next
            Next
            Dim obj As New ManagementObject()
            ' Linux reports the loopback's state as unknown although it is up.
            obj.Properties("IPEnabled") = (nic.OperationalStatus = OperationalStatus.Up OrElse nic.OperationalStatus = OperationalStatus.Unknown) AndAlso addresses.Count > 0
            obj.Properties("IPAddress") = If(addresses.Count > 0, addresses.ToArray(), Nothing)
            obj.Properties("IPSubnet") = If(subnets.Count > 0, subnets.ToArray(), Nothing)
            Return obj
        End Function

        ''' <summary>
        ''' Mono has no PrefixLength; Linux lists each IPv6 address with its prefix length in hex in
        ''' /proc/net/if_inet6.
        ''' </summary>
        Private Shared Function Ipv6PrefixLength(address As Net.IPAddress) As String
            Dim sHex As String = String.Concat(address.GetAddressBytes().Select(Function(b) b.ToString("x2")))
            For Each sLine As String In IO.File.ReadAllLines("/proc/net/if_inet6")
                Dim fields() As String = sLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If fields(0) = sHex Then Return Convert.ToInt32(fields(2), 16).ToString()
            Next
            Return ""
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable(Of ManagementObject)

        Private ReadOnly m_items As List(Of ManagementObject)

        Friend Sub New(items As List(Of ManagementObject))
            m_items = items
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ManagementObject) Implements IEnumerable(Of ManagementObject).GetEnumerator
            Return m_items.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ManagementObject
        Friend ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                ' A name the object does not hold throws KeyNotFoundException from the dictionary
                ' in this stub, whereas WMI throws ManagementException.
                Return Properties(propertyName)
            End Get
        End Property
    End Class
End Namespace
