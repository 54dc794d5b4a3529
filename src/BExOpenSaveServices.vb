Imports System.Runtime.InteropServices

Namespace Global.com.sap.bi.et.BExOpenSaveServices

    ''' <summary>
    ''' GenerateProgIdForType returns this ProgId attribute, so it becomes the registry key name
    ''' alongside the Guid's CLSID.
    ''' </summary>
    <ComVisible(True), Guid("AD8A7CB8-5065-45E2-AC04-BD78D3F10503"), ProgId("com.sap.bi.et.BExOpenSaveServices.OSCOMWrapper")>
    Public Class OSCOMWrapper
    End Class

    Public Class BExInstaller
        Inherits ComClassInstaller

        Public Sub New()
            ' Registration and removal both act on OSCOMWrapper.
            MyBase.New(GetType(OSCOMWrapper))
        End Sub
    End Class

End Namespace
