' Stand-in for the host program Excel. EXCEL_STUB says which Excel is installed:
' 32 (Hinstance is a number), 64 (Hinstance fails with an overflow, as 64-bit Excel's does) or none.
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class ExcelApplication
    Public Sub New()
        If Environment.GetEnvironmentVariable("EXCEL_STUB") = "none" Then
            Throw New COMException("Excel is not installed")
        End If
    End Sub

    Public ReadOnly Property Hinstance As Integer
        Get
            If Environment.GetEnvironmentVariable("EXCEL_STUB") = "64" Then
                Throw New OverflowException()
            End If
            Return Process.GetCurrentProcess().Id
        End Get
    End Property

    Public ReadOnly Property Application As ExcelApplication
        Get
            Return Me
        End Get
    End Property

    Public Sub Quit()
    End Sub
End Class
