' Declares the Win32 calls and structures needed to start a process under a logged-on user's
' token. WTSQueryUserToken yields the token for a session, and CreateProcessAsUser starts the
' program with that token and fills PROCESS_INFORMATION. The token and the returned process and
' thread handles stay open until CloseHandle releases them. SetLastError lets a caller read the
' failure code through Marshal.GetLastWin32Error whenever a call returns False.
Imports System.Runtime.InteropServices

''' <summary>
''' Session, process and handle calls that LaunchPopup uses to start a program in a user's session.
''' </summary>
Public Class WindowsAPI
    <DllImport("wtsapi32.dll", SetLastError:=True)> _
    Public Shared Function WTSQueryUserToken(ByVal SessionId As Integer, ByRef phToken As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The Unicode export is bound directly. lpCommandLine is an IntPtr because CreateProcessW may
    ''' write into the command line, so it must be IntPtr.Zero or a writable buffer.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="CreateProcessAsUserW", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function CreateProcessAsUser(ByVal hToken As IntPtr, ByVal lpApplicationName As String, ByVal lpCommandLine As IntPtr, _
        ByVal lpProcessAttributes As IntPtr, ByVal lpThreadAttributes As IntPtr, ByVal bInheritHandles As Boolean, _
        ByVal dwCreationFlags As UInteger, ByVal lpEnvironment As IntPtr, ByVal lpCurrentDirectory As String, _
        ByRef lpStartupInfo As STARTUPINFOW, ByRef lpProcessInformation As PROCESS_INFORMATION) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure PROCESS_INFORMATION
        ''' <summary>
        ''' hProcess and hThread are open handles owned by the caller, which must close both.
        ''' </summary>
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public dwProcessId As UInteger
        Public dwThreadId As UInteger
    End Structure

    ''' <summary>
    ''' The sequential Unicode layout matches STARTUPINFOW. cb must be set to Marshal.SizeOf of this
    ''' structure before the call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure STARTUPINFOW
        Public cb As UInteger
        Public lpReserved As String
        Public lpDesktop As String
        Public lpTitle As String
        Public dwX As UInteger
        Public dwY As UInteger
        Public dwXSize As UInteger
        Public dwYSize As UInteger
        Public dwXCountChars As UInteger
        Public dwYCountChars As UInteger
        Public dwFillAttribute As UInteger
        Public dwFlags As UInteger
        Public wShowWindow As UShort
        Public cbReserved2 As UShort
        Public lpReserved2 As IntPtr
        Public hStdInput As IntPtr
        Public hStdOutput As IntPtr
        Public hStdError As IntPtr
    End Structure
End Class
