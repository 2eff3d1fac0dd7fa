''' <summary>
''' Runs the built SingleClick.exe under mono as its caller does, each test with its own registry copy,
''' temp folder and config name, then reads the log and the config.
''' </summary>
Public Class SingleClickTests
    Implements IDisposable

    ''' <summary>
    ''' Root climbs four levels up from the test output folder, and the stubs and src folders are
    ''' resolved beneath it.
    ''' </summary>
    Private ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private ReadOnly Work As String = Directory.CreateTempSubdirectory("singleclick").FullName
    ''' <summary>
    ''' The config name comes from the unique temp folder's name, so each test instance writes its
    ''' own file in the shared system config directory.
    ''' </summary>
    Private ReadOnly CfgName As String = Path.GetFileName(Work) & ".syncfg"
    Private ReadOnly CfgPath As String = "/usr/share/Autodesk/Synergy/" & CfgName
    Private ReadOnly Sample As String = File.ReadAllText(Path.Combine(Root, "stubs", "Sample.syncfg"))

    ''' <summary>
    ''' Each test starts with a fresh copy of the sample config and a copy of the stub registry tree
    ''' under Work/reg, with the relative paths kept, so anything the program writes never reaches
    ''' the stubs.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(CfgPath))
        File.WriteAllText(CfgPath, Sample)
        Dim reg As String = Path.Combine(Root, "stubs", "registry")
        For Each f As String In Directory.GetFiles(reg, "*", SearchOption.AllDirectories)
            Dim dest As String = Path.Combine(Work, "reg", Path.GetRelativePath(reg, f))
            Directory.CreateDirectory(Path.GetDirectoryName(dest))
            File.Copy(f, dest)
        Next
    End Sub

    ''' <summary>
    ''' The config lives outside Work, so it is deleted on its own; the recursive delete also
    ''' removes the registry copy and the log.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(CfgPath)
        Directory.Delete(Work, True)
    End Sub

    ''' <summary>
    ''' Fails the test if the program runs past 60 seconds, and returns an empty string when no log
    ''' was written.
    ''' </summary>
    Private Function Run(ParamArray args() As String) As String
        Dim psi As New ProcessStartInfo("xvfb-run")
        For Each a As String In {"-a", "mono", Path.Combine(Root, "src", "bin", "Debug", "net48", "SingleClick.exe")}.Concat(args)
            psi.ArgumentList.Add(a)
        Next
        ' MONO_IOMAP=all lets mono map Windows-style paths onto the Linux file system.
        psi.Environment("MONO_IOMAP") = "all"
        psi.Environment("MONO_REGISTRY_PATH") = Path.Combine(Work, "reg")
        psi.Environment("TMPDIR") = Work
        Using p As Process = Process.Start(psi)
            Assert.True(p.WaitForExit(60000), "SingleClick did not end")
        End Using
        ' TMPDIR was set to Work, so the log is read from there.
        Dim log As String = Path.Combine(Work, "SingleClickMax.log")
        Return If(File.Exists(log), File.ReadAllText(log), "")
    End Function

    ''' <summary>
    ''' The name is pasted into the XPath inside single quotes, and an absent entry yields Nothing
    ''' before GetAttribute is called.
    ''' </summary>
    Private Function ExePath(name As String) As String
        Dim doc As New Xml.XmlDocument()
        doc.Load(CfgPath)
        Return CType(doc.SelectSingleNode("SynHubConfig/Application[@Name='" & name & "']"), Xml.XmlElement).GetAttribute("ExecutablePath")
    End Function

    <Fact>
    Public Sub PointsThe3dsMaxEntryAtThe64BitInstall()
        Dim log As String = Run("3dsMax", "x64", CfgName)
        Assert.Equal("C:\Program Files\Autodesk\3ds Max 2013\3dsmax.exe", ExePath("3ds Max"))
        Assert.Equal("C:\Program Files\Autodesk\Maya2013\bin\maya.exe", ExePath("Maya"))
        ' (?s) lets .* span line breaks, so these log entries must appear in this order.
        Assert.Matches("(?s)Max: 3dsMax.*Bit: x64.*SynCfg Path: .*Synergy\\" & CfgName & ".*Max App XML File Modified.*XML File Compared Successfully", log)
    End Sub

    <Fact>
    Public Sub ReadsTheDesignInstallFromWow6432NodeForX86()
        Dim log As String = Run("MAXDES", "x86", CfgName)
        Assert.Equal("C:\Program Files (x86)\Autodesk\3ds Max Design 2013\3dsmax.exe", ExePath("3ds Max"))
        Assert.Contains("XML File Compared Successfully", log)
    End Sub

    ' Error paths: each logs its error and leaves the config as it was.
    <Theory>
    <InlineData("3dsMax x64", "ERROR - Invalid numbers of arguments supplied")>
    <InlineData("3dsMax x64 missing.syncfg", "ERROR - Syncfg file not found")>
    <InlineData("MAXDES x64 {0}", "ERROR - Product is not installed (Installdir is invalid)")>
    Public Sub LogsTheErrorAndLeavesTheConfig(args As String, expected As String)
        ' {0} becomes this test's config name, and splitting on spaces gives separate arguments;
        ' "3dsMax x64" yields only two.
        Dim log As String = Run(String.Format(args, CfgName).Split(" "c))
        Assert.Contains(expected, log)
        Assert.DoesNotContain("Modified", log)
        ' The config text must match Sample exactly.
        Assert.Equal(Sample, File.ReadAllText(CfgPath))
    End Sub

    <Fact>
    Public Sub LogsAnErrorWhenTheConfigHasNo3dsMaxEntry()
        ' Renaming the Name attribute leaves no Application entry matching the name the program
        ' looks up.
        File.WriteAllText(CfgPath, Sample.Replace("Name=""3ds Max""", "Name=""Other"""))
        Dim log As String = Run("3dsMax", "x64", CfgName)
        Assert.Contains("ERROR - ", log)
        Assert.DoesNotContain("XML File Compared Successfully", log)
    End Sub
End Class
