Option Explicit On 

Imports System.Reflection
Imports Microsoft.Win32
Imports System.Text

Imports com.sap.bi.et.BExOpenSaveServices

Module BExInstaller

    'rote BEx 7.x
    Private Const SUFFIX As String = "7xbex"
    Private Const BEX_AUTO_FILE As String = "bex7x_file"
    Private Const BEX_DESCRIPTION As String = "SAP BEx 7.x Shortcut"
    Private Const BEX_RegSuffix As String = "com.sap.bi.et"


    ''' <summary>
    ''' Main Entry point. Analyzer does not depend on Office.
    ''' </summary>
    Sub Main(ByVal iCmdArgs As String())
        'Here all args are concatinated without white spaces because MS 
        'makes everything confusing with this stuff!
        Dim lArgBuilder As New StringBuilder
        For Each arg As String In iCmdArgs
            ' Arguments are upper-cased and joined with no separator, so "/verbose /list" becomes
            ' "/VERBOSE/LIST", and after "/VERBOSE" is removed it matches "/LIST".
            lArgBuilder.Append(arg.ToUpper)
        Next

        Dim lCMDArg As String = lArgBuilder.ToString

        Try
            'for now we believe the user and process every single argument to /verbose mode
            If lCMDArg.Contains("/VERBOSE") OrElse lCMDArg = "/HELP" Then
                ' The console listener is added before any trace call, so the version and argument
                ' lines also reach the console. /HELP alone adds it too, so the help text is shown.
                verbose()
                'Remove this keyword from the cmd argument, so that each following section does not need to cope with it
                lCMDArg = lCMDArg.Replace("/VERBOSE", "")
            End If

            ' Only the fourth part of the file version is printed.
            Trace.WriteLine("This is BExInstaller Version: " & FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FilePrivatePart.ToString)
            Trace.WriteLine("Arguments: " & lCMDArg)

            ' The whole joined string must equal one keyword. No arguments, an unknown one, or two
            ' keywords such as "/LIST/CHECK" all fall through to Install.
            Select Case lCMDArg
                Case "/UNINSTALL"
                    UnInstall()

                Case "/HELP"
                    Help()

                Case "/LIST"
                    List()

                Case "/CLEANUP"
                    CleanUp()

                Case "/CHECK"
                    Check()

                Case Else
                    Install()
            End Select
        Catch ex As Exception
            ' Any exception ends the remaining steps of the chosen action. It is traced, and the
            ' exit code 1 tells callers that the action failed.
            Trace.WriteLine(ex.ToString & vbCr & ex.Message & vbCr & ex.StackTrace)
            Environment.ExitCode = 1
        End Try

    End Sub

    ''' <summary>
    ''' Returns Registry Key
    ''' </summary>
    ''' 
    ''' <param name="iKeyName">The Keyname e.g. .xlst</param>
    ''' <param name="iSubKeyName">The default key name e.g. ""</param>
    ''' <returns>Value or empty if key was not found or iKeyName value does not exists</returns>
    ''' <remarks>No Registry Security Exception is thrown if registry was not availabe,
    ''' this is good because the programm also works if the regitry can not be updated</remarks>
    Private Function RegistryGet(ByVal iKeyName As String, ByVal iSubKeyName As String) As String
        Dim lKey As RegistryKey
        Try
            lKey = Registry.ClassesRoot.OpenSubKey(iKeyName, False)
            If (lKey Is Nothing) Then Return "" ' *** Warning: Key does not exist!
            If lKey.GetValue(iSubKeyName) Is Nothing Then Return "" ' *** Warning: Value does not exist!
            Return lKey.GetValue(iSubKeyName).ToString
        Catch objSE As System.Security.SecurityException
            Trace.WriteLine("BExConnect.RegistrySet: " & objSE.Message)
        Catch objUAE As UnauthorizedAccessException
            Trace.WriteLine("BExConnect.RegistrySet: " & objUAE.Message)
        Catch e As Exception
            Trace.WriteLine(e.ToString & vbCr & e.Message & vbCr & e.StackTrace)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Sets Registry Value
    ''' </summary>
    ''' <param name="iKeyName">Keyname e.g. .7xbex or bex7x_file\shell\open\command or com.sap.bi.et.analyzer.api.BExApplication</param>
    ''' <param name="iSubKeyName">Defaultvalue then use "" or other name</param>
    ''' <param name="iSubKeyValue">The value</param>
    Private Sub RegistrySet(ByVal iKeyName As String, ByVal iSubKeyName As String, ByVal iSubKeyValue As String)
        Dim lKey As RegistryKey
        lKey = Registry.ClassesRoot.OpenSubKey(iKeyName, True)
        If (lKey Is Nothing) Then
            ' CreateSubKey's key is closed at once, and the key is reopened writable. Exceptions are
            ' not caught here and reach the handler in Main.
            Registry.ClassesRoot.CreateSubKey(iKeyName).Close()
            lKey = Registry.ClassesRoot.OpenSubKey(iKeyName, True)
        End If
        lKey.SetValue(iSubKeyName, iSubKeyValue)
        lKey.Close()
    End Sub

    ''' <summary>
    ''' Associate BEx Suffixes Open and icon
    ''' </summary>
    Private Sub AssociateSuffix()
        Dim lPath = Assembly.GetExecutingAssembly().Location
        ' If the executable is named differently, the path is left unchanged and the association
        ' points at this file.
        lPath = lPath.Replace("BExInstaller.exe", "BExAnalyzer.exe") 'be careful with this test build

        'BEx 7.03 description
        RegistrySet("." & SUFFIX, "", BEX_AUTO_FILE)
        ' The chain is ".7xbex" to "bex7x_file" to its description, open command and icon.
        RegistrySet(BEX_AUTO_FILE, "", BEX_DESCRIPTION)
        ' This gives a quoted path plus the file argument, e.g. "...\BExAnalyzer.exe" %1, so paths
        ' with spaces still open.
        RegistrySet(BEX_AUTO_FILE & "\shell\open\command", "", """" & lPath & """ %1")
        ' Index 0 is the first icon in the analyzer executable.
        RegistrySet(BEX_AUTO_FILE & "\DefaultIcon", "", """" & lPath & """,0")

    End Sub


    ''' <summary>
    ''' Components are removed in the reverse of Install's order. The ".7xbex" association is left
    ''' in place.
    ''' </summary>
    Public Sub UnInstall()
        Trace.WriteLine("Entering Uninstall...")

        Trace.WriteLine("Uninstalling OSCOMWrapper...")
        Dim lBExInstaller As New com.sap.bi.et.BExOpenSaveServices.BExInstaller
        lBExInstaller.Uninstall()
        Trace.WriteLine("Uninstalled")

        Trace.WriteLine("Unistalling BExApi...")
        Dim lBExApiInstaller As New com.sap.bi.et.analyzer.api.BExInstaller
        lBExApiInstaller.Uninstall()
        Trace.WriteLine("Unistalled")

        Trace.WriteLine("Unistalling BExAddin...")
        Dim lBExAddinInstaller As New com.sap.bi.et.analyzer.addin.BExInstaller
        lBExAddinInstaller.Uninstall()
    End Sub

    ''' <summary>
    ''' Echoes every trace message to the console. It is added only by verbose.
    ''' </summary>
    Public Class BExInstallerListener
        Inherits TraceListener
        Public Overrides Sub Write(ByVal message As String)
            Console.Write(message)
        End Sub

        Public Overrides Sub WriteLine(ByVal message As String)
            Console.WriteLine(message)
        End Sub
    End Class

    Public Sub verbose()
        ' If /verbose output is required then the console output is expected
        ' so the trace output is also directed to the console
        Trace.Listeners.Add(New BExInstallerListener)
    End Sub

    Public Sub Install(Optional ByVal iverbose As Boolean = False)

        Trace.WriteLine("Installing BExApi...")
        Dim lBExApiInstaller As New com.sap.bi.et.analyzer.api.BExInstaller
        lBExApiInstaller.Install()
        Trace.WriteLine("Installed")

        Trace.WriteLine("Installing BExAddin...")
        Dim lBExAddinInstaller As New com.sap.bi.et.analyzer.addin.BExInstaller
        lBExAddinInstaller.Install()
        Trace.WriteLine("Installed")

        Trace.WriteLine("Installing OSCOMWrapper...")
        Dim lBExInstaller As New com.sap.bi.et.BExOpenSaveServices.BExInstaller
        lBExInstaller.Install()
        Trace.WriteLine("Installed")

        Trace.WriteLine("Associate Suffix")
        AssociateSuffix()
        Trace.WriteLine("Associated")

    End Sub


    Public Sub Help()
        Trace.WriteLine(" /UNINSTALL <- BEx Analyzer deregistrieren")
        Trace.WriteLine(" /LIST      <- Print BEx Analyzers registry keys")
        Trace.WriteLine(" /CHECK     <- Check BExConnect Instantiation via COM")
        Trace.WriteLine(" /CLEANUP   <- Delete BExAnalyzers Registry keys")
        Trace.WriteLine(" /VERBOSE   <- Register for com interop and print out infos")
    End Sub

    Public Sub List()
        ListKey(Registry.ClassesRoot)
    End Sub

    Public Sub ListKey(ByVal iRegKey As RegistryKey)
        Try
            Dim objSubKeyName As String
            ' This walks the whole of HKEY_CLASSES_ROOT, which can take long. An exception
            ' abandons only the remaining subkeys of the current level.
            For Each objSubKeyName In iRegKey.GetSubKeyNames()
                Dim objSubKey As RegistryKey = iRegKey.OpenSubKey(objSubKeyName, False)
                For Each objValueName As String In objSubKey.GetValueNames
                    Dim lValue As String
                    If objSubKey.GetValue(objValueName) Is Nothing Then
                        lValue = ""
                    Else
                        lValue = objSubKey.GetValue(objValueName).ToString
                    End If

                    ' A match on the suffix in the key path, the value name or the value data is
                    ' enough.
                    If lValue.Contains(BEX_RegSuffix) OrElse objSubKey.Name.Contains(BEX_RegSuffix) OrElse objValueName.Contains(BEX_RegSuffix) Then
                        Trace.WriteLine(objSubKey.Name & ";" & objValueName & ";" & lValue)
                    End If
                Next
                ListKey(objSubKey)
                objSubKey.Close()
            Next objSubKeyName
        Catch Ex As Exception
            'permissions required for this can be fairly high!
            'just exit this level of the regkey
            Trace.WriteLine(Ex.ToString & vbCr & Ex.StackTrace)
        End Try
    End Sub

    Public Sub CleanUp()
        CleanupKey(Registry.ClassesRoot)
    End Sub

    ''' <summary>
    '''  Delete BEx 7.x registry recursively
    ''' </summary>
    Public Sub CleanupKey(ByVal iRegKey As RegistryKey)

        ' delete keys that contain BEX_RegSuffix
        For Each objSubKeyName As String In iRegKey.GetSubKeyNames
            ' Matching subkeys are deleted with their whole tree first, so the recursion below
            ' never descends into them.
            If (objSubKeyName.Contains(BEX_RegSuffix)) Then
                Try
                    Trace.WriteLine("Deleting: " & iRegKey.Name & "/" & objSubKeyName)
                    iRegKey.DeleteSubKeyTree(objSubKeyName)
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString() & vbCr & ex.StackTrace)
                End Try
            End If
        Next objSubKeyName

        ' iterate through subkeys
        For Each objSubKeyName As String In iRegKey.GetSubKeyNames
            ' Names are read again after the deletions. A subkey that is gone is skipped, one that
            ' can't be opened is skipped with a trace, and the others are still cleaned up.
            Try
                Using lSubKey As RegistryKey = iRegKey.OpenSubKey(objSubKeyName, True)
                    If lSubKey IsNot Nothing Then CleanupKey(lSubKey)
                End Using
            Catch ex As Exception
                Trace.WriteLine(ex.ToString() & vbCr & ex.StackTrace)
            End Try
        Next objSubKeyName

        For Each objValueName As String In iRegKey.GetValueNames
            ' Values are handled after the subkeys. A value is deleted if its name or its data
            ' contains the suffix.
            If objValueName.Contains(BEX_RegSuffix) Then
                Try
                    Trace.WriteLine("Deleting: " & iRegKey.Name & "/" & objValueName)
                    iRegKey.DeleteValue(objValueName, False)
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString() & vbCr & ex.StackTrace)
                End Try
            ElseIf iRegKey.GetValue(objValueName, False) IsNot Nothing AndAlso iRegKey.GetValue(objValueName, False).ToString.Contains(BEX_RegSuffix) Then
                Trace.WriteLine("Deleting: " & iRegKey.Name & "/" & objValueName)
                Try
                    iRegKey.DeleteValue(objValueName)
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString() & vbCr & ex.StackTrace)
                End Try
            End If
        Next objValueName
    End Sub


    Public Sub Check()
        Dim lObj As Object = Nothing
        Trace.WriteLine("Trying to create instance of com.sap.bi.et.analyzer.addin.BExConnect.")
        Try
            ' The ProgID is resolved through the registry, so this tests the registration done by
            ' Install.
            lObj = CreateObject("com.sap.bi.et.analyzer.addin.BExConnect")
        Catch e As Exception
            Trace.WriteLine(e.Message)
        End Try
        If lObj Is Nothing Then
            Trace.WriteLine("FAILED.")
        Else
            Trace.WriteLine("SUCCEEDED.")
        End If
    End Sub


End Module
