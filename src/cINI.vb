' Reads and writes an INI file through the Win32 ANSI profile-string functions. The file path and
' a buffer size live in two fields that the iniSetup overloads set, and the constructor calls the
' single-name overload, which gives a buffer of 4000. Line breaks in values are stored as a marker
' token on write and turned back into CR LF by Read_Ini and ReadSectionKeys. ReadIniAsHashTable
' combines Read_Sections and ReadSectionKeys into a Hashtable of sections, each holding a
' Hashtable of key and value strings.
Imports System.IO
Imports System.Runtime.InteropServices

Class cINI
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer

    Private m_File As String
    ''' <summary>
    ''' Character capacity of each read buffer; when it is zero, each read method raises error 670.
    ''' </summary>
    Private m_Buffer As Integer


    Public Sub New(ByVal sFilename As String)
        iniSetup(sFilename)
    End Sub

    ''' <summary>
    ''' Always prefixes the application base directory, even when Filename already holds a path.
    ''' </summary>
    Sub iniSetup(Filename As String, BufferSize As Integer)
        m_Buffer = BufferSize
        m_File = AppDomain.CurrentDomain.BaseDirectory & Filename
    End Sub
    Sub iniSetup(Filename As String)
        m_Buffer = 4000
        ' A name containing any path separator or a drive colon is used as given; a bare name such
        ' as "app.ini" is placed in the application base directory.
        If Filename.Contains("\") OrElse Filename.Contains(":") OrElse Filename.Contains("/") Then
            m_File = Filename
        Else
            m_File = AppDomain.CurrentDomain.BaseDirectory & Filename
        End If
    End Sub
    Sub iniSetup(Filename As String, sDirectory As String, BufferSize As Integer)
        m_Buffer = BufferSize
        ' Collapses the separator doubled by the join, e.g. "C:\data\" and "x.ini" give
        ' "C:\data\x.ini". A network path keeps its leading "\\".
        m_File = (sDirectory & "\" & Filename).Replace("\\", "\").Replace("/\", "\")
        ' For "\\srv\share", the Replace leaves "\srv\share\x.ini", and this line restores
        ' "\\srv\share\x.ini".
        If sDirectory.StartsWith("\\") Then m_File = "\" & m_File
    End Sub
    ''' <summary>
    ''' Renames the file to the same name plus ".bak", so later reads find no file and return
    ''' defaults, and the next write starts a new file. Any failure, such as an existing .bak file,
    ''' is ignored and leaves the file in place.
    ''' </summary>
    Sub resetIni()
        Try
            Dim f As FileInfo
            f = New FileInfo(m_File)
            f.MoveTo(m_File & ".bak")
        Catch ex As Exception
        End Try
    End Sub
    Function Read_Ini(ByRef sSection As String, ByRef sKeyName As String, Optional ByRef sDefault As String = "")
        ' A zero buffer or an empty path raises error 670 before the API is called.
        If m_Buffer = Nothing Then Err.Raise("670", "INIReadWrite", "Buffer size not set")
        If m_File = "" Then Err.Raise("670", "INIReadWrite", "Filename not set")

        Dim retStr As String
        Dim valSize As Integer

        retStr = New String(vbNullChar, m_Buffer)
        ' The API copies the value, or sDefault when the key is absent, and returns its length
        ' without the terminating null. A value too long for the buffer arrives cut to m_Buffer -
        ' 1 characters.
        valSize = GetPrivateProfileString(sSection, sKeyName, sDefault, retStr, m_Buffer, m_File)

        If valSize <> Nothing Then
            retStr = Strings.Left(retStr, valSize)
        Else
            retStr = ""
        End If

        ' Undoes the encoding applied by Write_Ini, so a stored "a%%&&Chr(13)&&%%b" reads back as
        ' "a", CR LF, "b".
        retStr = Replace(retStr, "%%&&Chr(13)&&%%", vbCrLf)
        Return retStr
    End Function
    Sub Write_Ini(ByRef sSection As String, ByRef sKeyName As String, ByRef sValue As String)
        If m_Buffer = Nothing Then Err.Raise("670", "INIReadWrite", "Buffer size not set")
        If m_File = "" Then Err.Raise("670", "INIReadWrite", "Filename not set")


        ' sValue is ByRef, so after this call the caller's own variable holds the encoded text.
        sValue = Replace(sValue, vbCrLf, "%%&&Chr(13)&&%%")
        WritePrivateProfileString(sSection, sKeyName, sValue, m_File)
    End Sub
    Function Read_Sections() As String()
        If m_Buffer = Nothing Then Err.Raise("670", "INIReadWrite", "Buffer size not set")
        If m_File = "" Then Err.Raise("670", "INIReadWrite", "Filename not set")
        Dim retStr As String
        Dim valSize As Integer
        retStr = New String(vbNullChar, m_Buffer)
        ' Null section and key names return all section names, each followed by a null. For
        ' example, "a\0b\0" with count 4 is trimmed to "a\0b" and split into {"a","b"}. When there
        ' are no sections the result holds one empty element. ReadIniAsHashTable skips it.
        valSize = GetPrivateProfileString(Nothing, Nothing, Nothing, retStr, m_Buffer, m_File)
        If valSize <> Nothing Then retStr = Left(retStr, valSize - 1) Else retStr = ""
        Return Split(retStr, vbNullChar)
    End Function
    Function Read_Keys(ByRef sSection As String)
        If m_Buffer = Nothing Then Err.Raise("670", "INIReadWrite", "Buffer size not set")
        If m_File = "" Then Err.Raise("670", "INIReadWrite", "Filename not set")
        Dim retStr As String
        Dim valSize As Integer
        retStr = New String(vbNullChar, m_Buffer)
        ' Returns the key names as one null-separated string, not an array; "" when there are none.
        valSize = GetPrivateProfileString(sSection, Nothing, Nothing, retStr, m_Buffer, m_File)
        If valSize <> Nothing Then retStr = Left(retStr, valSize - 1) Else retStr = ""
        Return retStr
    End Function
    Function ReadSectionKeys(ByRef sSection As String) As Hashtable
        If m_Buffer = Nothing Then Err.Raise("670", "INIReadWrite", "Buffer size not set")
        If m_File = "" Then Err.Raise("670", "INIReadWrite", "Filename not set")

        Dim ht As New Hashtable
        Dim retStr As String
        Dim retStr2 As String
        Dim valSize As Integer

        retStr = New String(vbNullChar, m_Buffer)
        valSize = GetPrivateProfileString(sSection, Nothing, Nothing, retStr, m_Buffer, m_File)
        If valSize <> Nothing Then
            retStr = Strings.Left(retStr, valSize - 1)
        Else
            retStr = ""
        End If

        For Each s As String In Strings.Split(retStr, vbNullChar)
            Dim sKey As String
            Dim sVal As String
            Dim iSize2 As Integer

            sKey = s.Trim
            retStr = New String(vbNullChar, m_Buffer)
            retStr2 = New String(vbNullChar, m_Buffer)
            ' Each key costs one more API call on the same file, with retStr reused as the value
            ' buffer. Both key and value are trimmed before they are stored.
            iSize2 = GetPrivateProfileString(sSection, sKey, retStr2, retStr, m_Buffer, m_File)
            If iSize2 > 0 Then
                retStr = Strings.Left(retStr, iSize2)
            Else
                retStr = ""
            End If
            sVal = Replace(retStr.Trim, "%%&&Chr(13)&&%%", vbCrLf)

            ' A key name that appears twice keeps its first value; a blank name is skipped.
            If sKey <> "" AndAlso Not ht.ContainsKey(sKey) Then
                ht.Add(sKey, sVal)
            End If
        Next
        Return ht
    End Function
    ''' <summary>
    ''' Reads one value the way Read_Ini does, but leaves the line-break marker in the text. When
    ''' sDefaultKey is given, it is returned for a missing key.
    ''' </summary>
    Function Read_Key_Value(ByRef sSection As String, ByRef sKey As String, Optional ByRef sDefaultKey As String = Nothing)
        If m_Buffer = Nothing Then Err.Raise("670", "INIReadWrite", "Buffer size not set")
        If m_File = "" Then Err.Raise("670", "INIReadWrite", "Filename not set")
        Dim retStr As String
        Dim valSize As Integer

        retStr = New String(vbNullChar, m_Buffer)
        valSize = GetPrivateProfileString(sSection, sKey, sDefaultKey, retStr, m_Buffer, m_File)
        If valSize <> Nothing Then
            retStr = Strings.Left(retStr, valSize)
        Else
            retStr = ""
        End If

        Return retStr
    End Function

    Function ReadIniAsHashTable() As Hashtable
        ' Section names become the outer keys exactly as returned. Blank entries, such as the one
        ' Read_Sections gives for a file without sections, are skipped.
        Dim sSections() As String = Read_Sections()
        Dim ht As New Hashtable
        If sSections Is Nothing Then Return ht

        For Each sSection As String In sSections
            If sSection.Trim <> "" Then
                Dim htSection As Hashtable = ReadSectionKeys(sSection)
                ht.Add(sSection, htSection)
            End If
        Next
        Return ht
    End Function

    Function DeleteSection(ByRef sSection As String) As Boolean
        DeleteSection = False
        ' The checks sit inside the Try, so a missing buffer or path returns False instead of
        ' raising. True means only that no exception occurred.
        Try
            If m_Buffer = Nothing Then Err.Raise("670", "INIReadWrite", "Buffer size not set")
            If m_File = "" Then Err.Raise("670", "INIReadWrite", "Filename not set")
            ' A Nothing key name removes the whole section together with its keys.
            WritePrivateProfileString(sSection, Nothing, Nothing, m_File)
            DeleteSection = True
        Catch ex As Exception

        End Try

    End Function
    Function DeleteKey(ByRef sSection As String, ByRef sKeyName As String) As Boolean
        DeleteKey = False
        Try
            If m_Buffer = Nothing Then Err.Raise("670", "INIReadWrite", "Buffer size not set")
            If m_File = "" Then Err.Raise("670", "INIReadWrite", "Filename not set")
            ' A Nothing value removes only this key from the section.
            WritePrivateProfileString(sSection, sKeyName, Nothing, m_File)
            DeleteKey = True
        Catch ex As Exception

        End Try

    End Function
End Class
