''' <summary>
''' Exercises cINI against a fresh app.ini in a temporary directory of its own, made in the
''' constructor and removed with its contents in Dispose. xUnit builds a new instance for every
''' test, so no test sees another's file. Line breaks must be stored escaped and restored on
''' reading. Deletes, resetIni and a redirect through iniSetup must all act on the file.
''' </summary>
Public Class IniTests
    Implements IDisposable

    Private ReadOnly m_sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly m_sFile As String = Path.Combine(m_sDir, "app.ini")

    Public Sub New()
        Directory.CreateDirectory(m_sDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_sDir, True)
    End Sub

    <Fact>
    Public Sub WrittenValuesAreReadBackWithLineBreaks()
        Dim ini As New cINI(m_sFile)
        ini.Write_Ini("Main", "Greeting", "Hello" & vbCrLf & "world")
        ' Section and key names match regardless of case.
        Assert.Equal("Hello" & vbCrLf & "world", ini.Read_Ini("main", "GREETING"))
        Assert.Contains("Greeting=Hello%%&&Chr(13)&&%%world", File.ReadAllText(m_sFile))
        ' Read_Key_Value gives the stored text with the line-break escape left in.
        Assert.Equal("Hello%%&&Chr(13)&&%%world", ini.Read_Key_Value("Main", "Greeting"))
        Assert.Equal("fallback", ini.Read_Ini("Main", "Missing", "fallback"))
        Assert.True(String.IsNullOrEmpty(ini.Read_Ini("Other", "Missing")))
        ini.Write_Ini("Main", "Name", "Grüße")
        Assert.Equal("Grüße", ini.Read_Ini("Main", "Name"))
        ini.Write_Ini("Main", "Greeting", "Bye")
        Assert.Equal("Bye", ini.Read_Ini("Main", "Greeting"))
    End Sub

    ''' <summary>
    ''' Section A holds k1 and k2 (with blanks round its value), section B holds k3.
    ''' </summary>
    Private Function TwoSections() As cINI
        Dim ini As New cINI(m_sFile)
        ini.Write_Ini("A", "k1", "v1")
        ini.Write_Ini("A", "k2", " v2 ")
        ini.Write_Ini("B", "k3", "v3")
        Return ini
    End Function

    <Fact>
    Public Sub SectionsAndKeysAreListedAndReadAsTables()
        Dim ini As cINI = TwoSections()
        Assert.Equal({"A", "B"}, ini.Read_Sections())
        Assert.Equal("k1" & vbNullChar & "k2", ini.Read_Keys("A"))
        Dim ht As Hashtable = ini.ReadIniAsHashTable()
        Assert.Equal(2, ht.Count)
        ' The table holds one entry per section, and values come back trimmed: " v2 " reads as v2.
        Assert.Equal("v2", ht("A")("k2"))
        Assert.Equal("v3", ini.ReadSectionKeys("B")("k3"))
    End Sub

    <Fact>
    Public Sub KeysAndSectionsAreDeletedAndTheFileReset()
        Dim ini As cINI = TwoSections()
        Assert.True(ini.DeleteKey("A", "k1"))
        Assert.Equal("k2", ini.Read_Keys("A"))
        Assert.True(ini.DeleteSection("B"))
        Assert.Equal({"A"}, ini.Read_Sections())
        Assert.Equal(0, ini.ReadSectionKeys("B").Count)
        Assert.Equal("", ini.Read_Keys("B"))
        ini.resetIni()
        ' resetIni moves the file aside to a .bak copy, after which the section list holds one
        ' empty string.
        Assert.True(File.Exists(m_sFile & ".bak"))
        Assert.False(File.Exists(m_sFile))
        Assert.Equal({""}, ini.Read_Sections())
    End Sub

    <Fact>
    Public Sub DirectoryFormJoinsWithABackslashAndCutsToTheBuffer()
        Dim ini As New cINI(m_sFile)
        ini.iniSetup("other.ini", m_sDir & "/", 5)
        ini.Write_Ini("S", "Key", "abcdefgh")
        Assert.True(File.Exists(Path.Combine(m_sDir, "other.ini")))
        ' A buffer of 5 returns four of the eight characters written.
        Assert.Equal("abcd", ini.Read_Ini("S", "Key"))
        ini.iniSetup("bare.ini")
        ini.iniSetup("bare.ini", 100)
        Assert.True(String.IsNullOrEmpty(ini.Read_Ini("S", "Key")))
    End Sub
End Class
