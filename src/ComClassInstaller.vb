Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace Global.com.sap.bi.et

    ''' <summary>
    ''' Registers a component's COM class in HKEY_CLASSES_ROOT with the keys that COM registration
    ''' of a .NET class writes. RegistrationServices.RegisterAssembly is not implemented on Mono,
    ''' so the keys are written here. Each component's BExInstaller names its class.
    ''' </summary>
    Public MustInherit Class ComClassInstaller
        Private ReadOnly mComClass As Type

        Protected Sub New(ByVal iComClass As Type)
            mComClass = iComClass
        End Sub

        Private ReadOnly Property ProgId As String
            Get
                Return Marshal.GenerateProgIdForType(mComClass)
            End Get
        End Property

        Private ReadOnly Property Clsid As String
            Get
                Return mComClass.GUID.ToString("B").ToUpper
            End Get
        End Property

        ''' <summary>
        ''' HKCR\ProgId with its CLSID, and HKCR\CLSID\{guid} with InprocServer32 and ProgId
        ''' </summary>
        Public Sub Install()
            Using lKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(ProgId)
                lKey.SetValue("", mComClass.FullName)
                Using lClsid As RegistryKey = lKey.CreateSubKey("CLSID")
                    lClsid.SetValue("", Clsid)
                End Using
            End Using
            Using lKey As RegistryKey = Registry.ClassesRoot.CreateSubKey("CLSID\" & Clsid)
                lKey.SetValue("", mComClass.FullName)
                Using lServer As RegistryKey = lKey.CreateSubKey("InprocServer32")
                    lServer.SetValue("", "mscoree.dll")
                    lServer.SetValue("Class", mComClass.FullName)
                    lServer.SetValue("Assembly", mComClass.Assembly.FullName)
                    lServer.SetValue("CodeBase", mComClass.Assembly.CodeBase)
                End Using
                Using lProgId As RegistryKey = lKey.CreateSubKey("ProgId")
                    lProgId.SetValue("", ProgId)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Removes both keys; keys that are absent are skipped.
        ''' </summary>
        Public Sub Uninstall()
            Registry.ClassesRoot.DeleteSubKeyTree(ProgId, False)
            Registry.ClassesRoot.DeleteSubKeyTree("CLSID\" & Clsid, False)
        End Sub
    End Class

End Namespace
