' Lists the machine's IP addresses through a WMI query on Win32_NetworkAdapterConfiguration,
' taking the first address of each IP-enabled adapter, and offers them as a list or as one
' delimited string. g_lsIPs holds the list captured when the module is first used, while
' getStringListOfIPs queries again on each call.
Imports System.Management

Public Module modGetIPs

	Public g_lsIPs As List(Of String) = GetIPs()

	Public Function GetIPs() As List(Of String)
        Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration")
        Dim adapterList As ManagementObjectCollection = searcher.Get()
        Dim adapter As ManagementObject
        Dim ipsList As List(Of String) = New List(Of String)

		For Each adapter In adapterList
			If adapter("IPEnabled") Then
				Dim address As String() = CType(adapter("IPAddress"), String())
				Dim subnets As String() = CType(adapter("IPSubnet"), String())
				Dim cnt As Integer = 0

				For Each addy As String In address
					ipsList.Add(addy)
					cnt = cnt + 1

					' only want the first one
					If cnt = 1 Then Exit For
				Next

			End If
		Next

		Return ipsList
	End Function

	Public Function getStringListOfIPs(Optional ByVal sDelimiter As String = vbNewLine, Optional ByRef iCount As Integer = -1) As String
		Dim listOfIPs As List(Of String) = GetIPs()
		Dim sIps As String = ""
		Dim asRemoveChars() As Char = {" "c, vbCr, vbLf, vbTab, sDelimiter, ","c, ":"c, ";"c, "|"c}
		iCount = 0
		For Each sIp As String In listOfIPs
			iCount += 1
			sIps += sIp & sDelimiter
		Next
		' Trimming drops the trailing delimiter: addresses A and B with the default delimiter
		' build A, newline, B, newline, and the last newline is removed.
		sIps = sIps.Trim(asRemoveChars)
		If sIps.Length = 0 Then sIps = "No IP Address Found"
		Return sIps
	End Function
End Module
