Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' Measures time since the last keyboard or mouse input by subtracting the Win32 last-input tick
''' from the current tick count, and returns it as milliseconds, as a TimeSpan, or as a
''' within-N-minutes check.
''' </summary>
Public Module IdleDetector

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetLastInputInfo(ByRef plii As LASTINPUTINFO) As Boolean
    End Function

    <StructLayout(LayoutKind.Sequential)>
    Private Structure LASTINPUTINFO
        Public cbSize As UInteger
        Public dwTime As UInteger
    End Structure

    <DllImport("kernel32.dll")>
    Private Function GetTickCount() As UInteger
    End Function

    Public Function GetIdleTimeMs() As UInteger
        Dim info As New LASTINPUTINFO()
        info.cbSize = CUInt(Marshal.SizeOf(GetType(LASTINPUTINFO)))
        If Not GetLastInputInfo(info) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error())
        End If
        ' Both tick counts wrap after about 49.7 days, and widening to Long then masking to 32
        ' bits keeps the difference correct; for example, tick 5 minus &HFFFFFFFB gives 10.
        Return CUInt((CLng(GetTickCount()) - CLng(info.dwTime)) And &HFFFFFFFFL)
    End Function

    Public Function GetIdleTime() As TimeSpan
        Return TimeSpan.FromMilliseconds(GetIdleTimeMs())
    End Function

    Public Function HadInteractionWithin(minutes As Integer) As Boolean
        Return GetIdleTime() <= TimeSpan.FromMinutes(minutes)
    End Function

End Module
