Imports System.Runtime.InteropServices

Namespace Global.com.sap.bi.et.analyzer.api

    ''' <summary>
    ''' ComClassInstaller takes this Guid as the CLSID and this ProgId as the HKEY_CLASSES_ROOT key
    ''' name.
    ''' </summary>
    <ComVisible(True), Guid("0CED9A6C-5F0F-4EDC-8E33-04279028683B"), ProgId("com.sap.bi.et.analyzer.api.BExApplication")>
    Public Class BExApplication
    End Class

    Public Class BExInstaller
        Inherits ComClassInstaller

        Public Sub New()
            ' Binds this installer to BExApplication.
            MyBase.New(GetType(BExApplication))
        End Sub
    End Class

End Namespace
