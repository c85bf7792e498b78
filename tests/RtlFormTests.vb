Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Builds a right-to-left base form inside a host program of its own: an .exe made here and run in
''' an application domain of its own, whose .config names the culture and which may carry Global
''' resources.
''' </summary>
Public Class RtlHost
    ''' <summary>
    ''' Xlib's XSetErrorHandler installs a handler and returns the one it replaced; IntPtr.Zero
    ''' installs Xlib's default.
    ''' </summary>
    <DllImport("libX11")>
    Private Shared Function XSetErrorHandler(handler As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Runs inside the new domain as the host's entry point. ExecuteAssembly returns only an exit
    ''' code, so the results go back through domain data under "result": direction, layout, UI
    ''' culture, the button's Left and the localized title, in that order.
    ''' </summary>
    Public Shared Sub Run()
        Using f As New frmRTLBase, pnl As New Panel With {.Size = New Size(200, 100)}
            Dim btn As New Button With {.Location = New Point(10, 5), .Size = New Size(50, 20)}
            pnl.Controls.Add(btn)
            f.Controls.Add(pnl)
            f.ApplyRTL()
            AppDomain.CurrentDomain.SetData("result", {f.RightToLeft.ToString(), f.RightToLeftLayout.ToString(),
                Thread.CurrentThread.CurrentUICulture.Name, btn.Left.ToString(), f.GetLocalizedResource("Title")})
        End Using
    End Sub

    ''' <summary>
    ''' Each call builds a host under a GUID name, so runs never share an exe, resource name or
    ''' domain name. It is saved in this domain's base directory, which is also the new domain's
    ''' ApplicationBase, so the host can load this assembly for RtlHost.Run.
    ''' </summary>
    Public Shared Function RunWith(sCulture As String, sTitle As String) As String()
        Dim name As New AssemblyName("RtlHost" & Guid.NewGuid().ToString("N"))
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sExe As String = Path.Combine(sDir, name.Name & ".exe")
        Dim ab As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, sDir)
        Dim mb As ModuleBuilder = ab.DefineDynamicModule(name.Name & ".exe", name.Name & ".exe")
        If sTitle IsNot Nothing Then
            ' Resources are embedded under the name <host name>.Global.resources only when a title
            ' is given; with Nothing the host has none.
            mb.DefineResource(name.Name & ".Global.resources", "", ResourceAttributes.Public).AddResource("Title", sTitle)
        End If
        Dim tb As TypeBuilder = mb.DefineType("Program", TypeAttributes.Public)
        Dim main As MethodBuilder = tb.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, GetType(Void), Type.EmptyTypes)
        ' Main only calls RtlHost.Run and returns.
        main.GetILGenerator().Emit(OpCodes.Call, GetType(RtlHost).GetMethod("Run"))
        main.GetILGenerator().Emit(OpCodes.Ret)
        tb.CreateType()
        ' The entry point is set before Save so ExecuteAssembly has a Main to run.
        ab.SetEntryPoint(main)
        ab.Save(name.Name & ".exe")
        ' The culture is written as the SelectedAppCulture application setting into the host's
        ' config file, which the new domain is given as its ConfigurationFile.
        File.WriteAllText(sExe & ".config",
            <configuration>
                <configSections>
                    <sectionGroup name="applicationSettings" type="System.Configuration.ApplicationSettingsGroup, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089">
                        <section name="Ralvaria.Forms.My.MySettings" type="System.Configuration.ClientSettingsSection, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"/>
                    </sectionGroup>
                </configSections>
                <applicationSettings>
                    <Ralvaria.Forms.My.MySettings>
                        <setting name="SelectedAppCulture" serializeAs="String"><value><%= sCulture %></value></setting>
                    </Ralvaria.Forms.My.MySettings>
                </applicationSettings>
            </configuration>.ToString())
        ' ExecuteAssembly runs the host on this thread, so a UI culture it sets would outlive the
        ' call; it is put back in Finally.
        Dim uiCulture As Globalization.CultureInfo = Thread.CurrentThread.CurrentUICulture
        Dim setup As New AppDomainSetup With {.ApplicationBase = sDir, .ConfigurationFile = sExe & ".config"}
        ' The host's Windows Forms sets the process's X error handler; it goes with its domain, so
        ' this domain's comes back afterwards.
        Dim xErrorHandler As IntPtr = XSetErrorHandler(IntPtr.Zero)
        XSetErrorHandler(xErrorHandler)
        Dim domain As AppDomain = AppDomain.CreateDomain(name.Name, Nothing, setup)
        Try
            domain.ExecuteAssembly(sExe)
            Return domain.GetData("result")
        Finally
            Thread.CurrentThread.CurrentUICulture = uiCulture
            ' The domain is unloaded before its exe and config are deleted.
            AppDomain.Unload(domain)
            XSetErrorHandler(xErrorHandler)
            File.Delete(sExe)
            File.Delete(sExe & ".config")
        End Try
    End Function
End Class

Public Class RtlFormTests
    <Fact>
    Public Sub RightToLeftCultureFromTheHostConfigMirrorsTheForm()
        ' The panel's button keeps its gap to the other edge: 200 - 50 - 10.
        Assert.Equal({"Yes", "True", "ar-SA", "140", "Arabic title"}, RtlHost.RunWith("ar-SA", "Arabic title"))
    End Sub

    <Fact>
    Public Sub EmptyCultureStaysLeftToRight()
        ' A host program without Global resources gets "" for every string.
        Assert.Equal({"No", "False", "", "140", ""}, RtlHost.RunWith("", Nothing))
    End Sub

    <Fact>
    Public Sub RemoveSpecialCharactersKeepsLettersDigitsAndUnderscores()
        ' The space, ! and ? go; letters, digits and the underscore stay.
        Assert.Equal("Save_File2", frmRTLBase.RemoveSpecialCharacters("Save_File 2!?"))
    End Sub

    <Fact>
    Public Sub UpdateResourceFileKeepsRemovesAndAdds()
        Dim sFile As String = Path.GetTempFileName()
        Try
            ' The writer writes the file only when closed, so the Using block ends before
            ' UpdateResourceFile reads it.
            Using w As New Resources.ResXResourceWriter(sFile)
                w.AddResource("Keep", "old")
                w.AddResource("Drop", "gone")
            End Using
            ' Keep already exists and keeps its old value, Drop is removed, Add is new, and a
            ' Nothing value is stored as an empty string.
            frmRTLBase.UpdateResourceFile(New Hashtable From {{"Keep", "new"}, {"Add", "added"}, {"Empty", Nothing}}, New List(Of String) From {"Drop"}, sFile)
            Dim entries As New Dictionary(Of String, String)
            Using r As New Resources.ResXResourceReader(sFile)
                For Each e As DictionaryEntry In r
                    entries.Add(e.Key, e.Value)
                Next
            End Using
            Assert.Equal(New Dictionary(Of String, String) From {{"Keep", "old"}, {"Add", "added"}, {"Empty", ""}}, entries)
        Finally
            File.Delete(sFile)
        End Try
    End Sub
End Class
