Imports System.IO
Imports Xunit

''' <summary>
''' Starts the built BExInstaller.exe under mono, as a user does, each test with a registry folder
''' of its own (MONO_REGISTRY_PATH), and reads what it prints.
''' </summary>
Public Class BExInstallerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own fresh, uniquely named
    ''' registry folder.
    ''' </summary>
    Private ReadOnly mRegistry As String = Path.Combine(Path.GetTempPath(), "bexreg-" & Guid.NewGuid.ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder exists only if the installer wrote something, and it is deleted with all its
        ' contents.
        If Directory.Exists(mRegistry) Then Directory.Delete(mRegistry, True)
    End Sub

    Private Function Run(ByVal ParamArray iArgs As String()) As String
        ' The executable path is quoted so spaces in the base directory survive, and the arguments
        ' are joined with single spaces.
        Dim lInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BExInstaller.exe") & """ " & String.Join(" ", iArgs))
        lInfo.UseShellExecute = False
        lInfo.RedirectStandardOutput = True
        ' Mono keeps its registry under this folder, so the installer's keys land here and not in
        ' the user's registry.
        lInfo.EnvironmentVariables("MONO_REGISTRY_PATH") = mRegistry
        Using lProcess As Process = Process.Start(lInfo)
            ' Output is read to the end before waiting, so a full pipe buffer cannot leave both
            ' processes blocked.
            Dim lOutput As String = lProcess.StandardOutput.ReadToEnd
            lProcess.WaitForExit()
            Return lOutput
        End Using
    End Function

    ''' <summary>The default value of a key, as Mono's registry keeps it in its folder.</summary>
    Private Function DefaultValue(ByVal iKeyPath As String) As String
        ' Mono keeps each key as a folder holding values.xml, and slashes in iKeyPath such as
        ' "bex7x_file/shell/open/command" become nested folders.
        Dim lFile As String = Path.Combine(mRegistry, "ClassesRoot", iKeyPath, "values.xml")
        ' Single throws unless exactly one unnamed value exists, so a missing or doubled default
        ' value fails the test.
        Return XElement.Load(lFile).Elements("value").Single(Function(v) v.@name = "").Value
    End Function

    Private Function ListedLines() As String()
        ' Keeps only the registry entries that /list prints, dropping the other verbose lines.
        Return Run("/verbose", "/list").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("HKEY_CLASSES_ROOT")).ToArray
    End Function

    <Fact>
    Public Sub InstallRegistersTheComponentsAndAssociatesTheSuffix()
        Dim lOutput As String = Run("/verbose")
        ' Components are installed in this order, and the suffix is associated last.
        Assert.Contains("Installing BExApi..." & vbLf & "Installed" & vbLf & "Installing BExAddin..." & vbLf & "Installed" & vbLf &
                        "Installing OSCOMWrapper..." & vbLf & "Installed" & vbLf & "Associate Suffix" & vbLf & "Associated", lOutput)
        Assert.Equal("bex7x_file", DefaultValue(".7xbex"))
        Assert.Equal("SAP BEx 7.x Shortcut", DefaultValue("bex7x_file"))
        Assert.EndsWith("BExAnalyzer.exe"" %1", DefaultValue("bex7x_file/shell/open/command"))
        Assert.EndsWith("BExAnalyzer.exe"",0", DefaultValue("bex7x_file/defaulticon"))
    End Sub

    <Fact>
    Public Sub ListShowsTheProgIdsAndTheirClsidEntries()
        Run()
        Dim lLines As String() = ListedLines()
        For Each lClass As String In {"com.sap.bi.et.analyzer.api.BExApplication", "com.sap.bi.et.analyzer.addin.BExConnect", "com.sap.bi.et.BExOpenSaveServices.OSCOMWrapper"}
            ' Entries print as path;name;value, so an unnamed default value gives ";;", and the
            ' ProgId key appears in lower case.
            Assert.Contains("HKEY_CLASSES_ROOT\" & lClass.ToLower & ";;" & lClass, lLines)
            ' The CLSID entry is matched by its prefix and its ProgId suffix, without spelling out
            ' the GUID.
            Assert.Contains(lLines, Function(l) l.StartsWith("HKEY_CLASSES_ROOT\clsid\{") AndAlso l.EndsWith("\progid;;" & lClass))
            Assert.Contains(lLines, Function(l) l.EndsWith("\inprocserver32;Class;" & lClass))
        Next
    End Sub

    <Fact>
    Public Sub CheckCreatesBExConnect()
        ' /check prints SUCCEEDED. when it can create the class.
        Assert.Contains("SUCCEEDED.", Run("/verbose", "/check"))
    End Sub

    <Fact>
    Public Sub UninstallRemovesTheComRegistrationButNotTheSuffix()
        Run()
        Dim lOutput As String = Run("/verbose", "/uninstall")
        Assert.Contains("Unistalling BExAddin...", lOutput)
        ' After uninstalling, /list shows no HKEY_CLASSES_ROOT entries at all.
        Assert.Empty(ListedLines())
        ' The .7xbex association survives uninstalling.
        Assert.Equal("bex7x_file", DefaultValue(".7xbex"))
    End Sub

    <Fact>
    Public Sub HelpShowsTheFiveOptions()
        Dim lLines As String() = Run("/verbose", "/help").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Option lines start with a space and a slash and carry an arrow, and exactly five must be
        ' present.
        Assert.Equal(5, lLines.Where(Function(l) l.StartsWith(" /") AndAlso l.Contains("<-")).Count)
    End Sub

    <Fact>
    Public Sub ArgumentsInAnyCaseAndVerboseAnywherePickTheSameJob()
        ' Arguments are echoed upper-cased, and /verbose is honoured even after the job keyword.
        Assert.Contains("Arguments: /HELP" & vbLf & " /UNINSTALL", Run("/hElP", "/Verbose"))
        ' Without /verbose, the installer prints nothing.
        Assert.Equal("", Run("/check"))
    End Sub

    <Fact>
    Public Sub TwoKeywordsFallThroughToInstall()
        Dim lOutput As String = Run("/verbose", "/list", "/check")
        ' The two keywords are echoed joined together, and because that pair is no single job,
        ' install runs, as "Associated" shows.
        Assert.Contains("Arguments: /LIST/CHECK", lOutput)
        Assert.Contains("Associated", lOutput)
    End Sub

    <Fact>
    Public Sub UninstallWithNothingInstalledEndsWithoutException()
        ' Starts from an empty registry folder, so there is nothing to remove.
        Dim lOutput As String = Run("/verbose", "/uninstall")
        Assert.Contains("Unistalling BExAddin...", lOutput)
        Assert.DoesNotContain("Exception", lOutput)
    End Sub

    <Fact>
    Public Sub CleanupDeletesWhatListShowsButNotTheSuffix()
        Run()
        ' A subkey that can't be opened (Mono opens keys by their lower-case name) is skipped.
        Directory.CreateDirectory(Path.Combine(mRegistry, "ClassesRoot", "clsid", "{05efc337-0a11-4580-ab84-b0644889750d}", "Unopenable"))
        Dim lOutput As String = Run("/verbose", "/cleanup")
        ' Each deleted value is printed as its key path, a slash and the value name.
        Assert.Matches("Deleting: HKEY_CLASSES_ROOT\\clsid\\\{[^}]+\}\\inprocserver32/Class", lOutput)
        Assert.Contains("Deleting: HKEY_CLASSES_ROOT/com.sap.bi.et.analyzer.addin.bexconnect", lOutput)
        Assert.Empty(ListedLines())
        ' Cleanup leaves the suffix association in place, just as uninstall does.
        Assert.Equal("bex7x_file", DefaultValue(".7xbex"))
    End Sub
End Class
