' Declares the Windows interop for prompting for a credential and verifying it. This covers the
' credential dialog, packing and unpacking the authentication buffer, a network logon, and freeing
' the returned memory and token. ClearStringBuilderContents overwrites unpacked text before
' clearing it. The private constructor leaves the class with shared members only.
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text

Public NotInheritable Class WindowsReAuth

    Private Const CREDUIWIN_GENERIC As Integer = &H1
    Private Const CREDUIWIN_IN_CRED_ONLY As Integer = &H20
    ''' <summary>
    ''' A network logon checks the password without starting an interactive session, and the token
    ''' it returns must be released with CloseHandle.
    ''' </summary>
    Private Const LOGON32_LOGON_NETWORK As Integer = 3
    Private Const LOGON32_PROVIDER_DEFAULT As Integer = 0

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure CREDUI_INFO
        Public cbSize As Integer
        Public hwndParent As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public pszMessageText As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pszCaptionText As String
        Public hbmBanner As IntPtr
    End Structure

    ''' <summary>
    ''' Returns 0 on success. The output buffer belongs to the caller, who frees it with
    ''' CoTaskMemFree and zeroes it first because it holds the packed password.
    ''' </summary>
    <DllImport("credui.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CredUIPromptForWindowsCredentials(
        ByRef pUiInfo As CREDUI_INFO,
        dwAuthError As Integer,
        ByRef pulAuthPackage As UInteger,
        pvInAuthBuffer As IntPtr,
        ulInAuthBufferSize As UInteger,
        ByRef ppvOutAuthBuffer As IntPtr,
        ByRef pulOutAuthBufferSize As UInteger,
        ByRef pfSave As Boolean,
        dwFlags As Integer) As Integer
    End Function

    ''' <summary>
    ''' Each pcch argument carries its StringBuilder's capacity in. If a capacity is too small, the
    ''' call fails and reports the size it needs.
    ''' </summary>
    <DllImport("credui.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CredUnPackAuthenticationBuffer(
        dwFlags As Integer,
        pAuthBuffer As IntPtr,
        cbAuthBuffer As UInteger,
        pszUserName As StringBuilder,
        ByRef pcchMaxUserName As Integer,
        pszDomainName As StringBuilder,
        ByRef pcchMaxDomainName As Integer,
        pszPassword As StringBuilder,
        ByRef pcchMaxPassword As Integer) As Boolean
    End Function

    <DllImport("credui.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CredPackAuthenticationBuffer(
        dwFlags As Integer,
        pszUserName As String,
        pszPassword As String,
        pPackedCredentials As IntPtr,
        ByRef pcbPackedCredentials As UInteger) As Boolean
    End Function

    <DllImport("ole32.dll")>
    Private Shared Sub CoTaskMemFree(pv As IntPtr)
    End Sub

    ''' <summary>
    ''' Bound to RtlZeroMemory so a native buffer can be wiped in place. Size is IntPtr to match the
    ''' native size type.
    ''' </summary>
    <DllImport("ntdll.dll", EntryPoint:="RtlZeroMemory")>
    Private Shared Sub ZeroMemory(dest As IntPtr, size As IntPtr)
    End Sub

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function LogonUser(
        lpszUsername As String,
        lpszDomain As String,
        lpszPassword As String,
        dwLogonType As Integer,
        dwLogonProvider As Integer,
        ByRef phToken As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes NUL over each character before Clear, so the existing buffer is overwritten rather
    ''' than only shortened. A null builder is ignored.
    ''' </summary>
    Private Shared Sub ClearStringBuilderContents(sb As StringBuilder)
        If sb Is Nothing Then Return
        For i As Integer = 0 To sb.Length - 1
            sb(i) = ChrW(0)
        Next
        sb.Clear()
    End Sub

End Class
