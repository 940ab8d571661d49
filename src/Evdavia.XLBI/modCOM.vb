Option Explicit On

Module modCOM
    Public Sub ReleaseCOMObject(ByRef objCOM As Object)
        'Release a COM object cleanly. This makes sure there are no leaks and excel.exe gets exited when we shut down
        If objCOM Is Nothing Then Exit Sub

        Call System.Runtime.InteropServices.Marshal.ReleaseComObject(objCOM)
        ' FinalReleaseComObject drops every remaining reference, so any other variable holding
        ' this wrapper becomes unusable.
        Call System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objCOM)
        objCOM = Nothing

    End Sub

End Module
