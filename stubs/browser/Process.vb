' Stand-in for the shell's default browser, the part of System.Diagnostics.Process that BrineRia
' uses to open web links. Mono 6.8 fails every Process.Start of a URL with UseShellExecute
' ("Cannot find the specified file"), so off Windows the link is handed to xdg-open from PATH
' (stubs/browser/xdg-open here). It lies in BrineRia's namespace, so the program's calls bind to
' it; everything else goes on to System.Diagnostics.Process.
Imports System.Diagnostics

Namespace BrineRia

    Public NotInheritable Class Process

        Private Sub New()
        End Sub

        Public Shared Function Start(startInfo As ProcessStartInfo) As System.Diagnostics.Process
            If startInfo.UseShellExecute AndAlso Environment.OSVersion.Platform = PlatformID.Unix Then
                Return System.Diagnostics.Process.Start(New ProcessStartInfo("xdg-open", """" & startInfo.FileName & """") With {.UseShellExecute = False})
            End If
            Return System.Diagnostics.Process.Start(startInfo)
        End Function

        Public Shared Function GetCurrentProcess() As System.Diagnostics.Process
            Return System.Diagnostics.Process.GetCurrentProcess()
        End Function

    End Class

End Namespace
