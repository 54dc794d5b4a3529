Imports System.Runtime.InteropServices

Namespace Global.com.sap.bi.et.analyzer.addin

    ''' <summary>
    ''' Type.GUID and GenerateProgIdForType read this Guid and ProgId when ComClassInstaller writes
    ''' the class's registry keys.
    ''' </summary>
    <ComVisible(True), Guid("05EFC337-0A11-4580-AB84-B0644889750D"), ProgId("com.sap.bi.et.analyzer.addin.BExConnect")>
    Public Class BExConnect
    End Class

    Public Class BExInstaller
        Inherits ComClassInstaller

        Public Sub New()
            ' Names the class to register.
            MyBase.New(GetType(BExConnect))
        End Sub
    End Class

End Namespace
