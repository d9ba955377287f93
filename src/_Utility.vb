' Stops running code by aborting the calling thread, which raises ThreadAbortException.
Imports System
Imports System.Runtime.CompilerServices
Imports Microsoft.Office.Core
Imports EnvDTE

Public Module _Utility
    Sub StopDebugging()
        System.Threading.Thread.CurrentThread.Abort()
    End Sub
End Module
