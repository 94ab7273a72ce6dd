' Lists the sessions on a named Terminal Services server through wtsapi32 and returns them as
' managed records. GetSessions opens a server handle, asks for a native array of session entries
' and copies each entry into WTS_SESSION_INFO. It then frees the native buffer and maps each entry
' to strSessionsInfo, turning the state into text through GetConnectionState. The server handle is
' closed in Finally on success and on failure.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Public Class ManagedWTSAPI
#Region "P-invoke declarations"
    <DllImport("wtsapi32.dll", EntryPoint:="WTSEnumerateSessions", CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.StdCall, BestFitMapping:=True, ThrowOnUnmappableChar:=True)> _
   Private Shared Function WTSEnumerateSessions(ByVal hServer As IntPtr, <MarshalAs(UnmanagedType.U4)> ByVal Reserved As Integer, <MarshalAs(UnmanagedType.U4)> ByVal Vesrion As Integer, ByRef ppSessionInfo As IntPtr, <MarshalAs(UnmanagedType.U4)> ByRef pCount As Integer) As Integer
    End Function

    <DllImport("wtsapi32.dll")> _
    Private Shared Sub WTSFreeMemory(ByVal pMemory As IntPtr)
    End Sub

    <DllImport("wtsapi32.dll", EntryPoint:="WTSOpenServer", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function WTSOpenServer(ByVal pServerName As String) As IntPtr
    End Function

    <DllImport("wtsapi32.dll", EntryPoint:="WTSCloseServer", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Sub WTSCloseServer(ByVal hServer As IntPtr)
    End Sub
#End Region

    Public Function GetSessions(ByVal ServerName As String) As strSessionsInfo()
        Dim hServer As IntPtr
        Try
            hServer = WTSOpenServer(ServerName)
            Dim pSessionInfo As IntPtr = IntPtr.Zero
            Dim sessionCount As Integer = 0
            Try
                ' Reserved is passed as 0 and version as 1. On success pSessionInfo points at
                ' sessionCount contiguous entries and retval is nonzero.
                Dim retval As Integer = WTSEnumerateSessions(hServer, 0, 1, pSessionInfo, sessionCount)
                Dim dataSize As Integer = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
                ' Entries are walked by pointer arithmetic, each one dataSize bytes past the last.
                ' In a 64-bit process the structure is 24 bytes (4 for the ID, 4 padding, 8 for
                ' the name pointer, 4 for the state, 4 padding), so entry 2 starts 48 bytes past
                ' the base.
                Dim current As Int64 = pSessionInfo.ToInt64()
                Dim i As Integer
                Dim WTSSessionInfo As WTS_SESSION_INFO()
                Dim SessionsInfo As strSessionsInfo()

                If retval <> 0 Then
                    ReDim WTSSessionInfo(sessionCount - 1)
                    For i = 0 To sessionCount - 1
                        ' PtrToStructure copies the station name into a managed string, so nothing
                        ' read here depends on the native buffer once the loop ends.
                        WTSSessionInfo(i) = CType(Marshal.PtrToStructure(New IntPtr(current), GetType(WTS_SESSION_INFO)), WTS_SESSION_INFO)
                        current += dataSize
                    Next
                    ' This comes after every entry has been copied, because reading from the
                    ' buffer after it is freed would be invalid.
                    WTSFreeMemory(pSessionInfo)
                    ReDim SessionsInfo(WTSSessionInfo.GetUpperBound(0))

                    For i = 0 To SessionsInfo.GetUpperBound(0)
                        SessionsInfo(i).SessionID = WTSSessionInfo(i).SessionID
                        SessionsInfo(i).StationName = WTSSessionInfo(i).pWinStationName
                        SessionsInfo(i).ConnectionState = GetConnectionState(WTSSessionInfo(i).State)
                    Next
                    ReDim WTSSessionInfo(-1)
                    Return SessionsInfo
                Else
                    Throw New ApplicationException("No data retruned")
                End If
            Catch ex As Exception
                ' This also catches the ApplicationException thrown just above and rewraps it with
                ' the last Win32 error code. The outer handler then rewraps again, keeping only
                ' the message text.
                Throw New Exception(ex.Message & vbCrLf & Marshal.GetLastWin32Error())
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' This runs even when WTSOpenServer itself threw, in which case hServer is still zero.
            WTSCloseServer(hServer)
        End Try
    End Function

    ''' <summary>
    ''' Any value outside the ten listed states falls to "Unknown connect state".
    ''' </summary>
    Private Function GetConnectionState(ByVal State As WTS_CONNECTSTATE_CLASS) As String
        Select Case State
            Case WTS_CONNECTSTATE_CLASS.WTSActive
                Return "Active"
            Case WTS_CONNECTSTATE_CLASS.WTSConnected
                Return "Connected"
            Case WTS_CONNECTSTATE_CLASS.WTSConnectQuery
                Return "Query"
            Case WTS_CONNECTSTATE_CLASS.WTSDisconnected
                Return "Disconnected"
            Case WTS_CONNECTSTATE_CLASS.WTSDown
                Return "Down"
            Case WTS_CONNECTSTATE_CLASS.WTSIdle
                Return "Idle"
            Case WTS_CONNECTSTATE_CLASS.WTSInit
                Return "Initializing."
            Case WTS_CONNECTSTATE_CLASS.WTSListen
                Return "Listen"
            Case WTS_CONNECTSTATE_CLASS.WTSReset
                Return "reset"
            Case WTS_CONNECTSTATE_CLASS.WTSShadow
                Return "Shadowing"
            Case Else
                Return "Unknown connect state"
        End Select
    End Function

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Private Structure WTS_SESSION_INFO
        Public SessionID As Int32
        Public pWinStationName As String
        Public State As WTS_CONNECTSTATE_CLASS
    End Structure

    ''' <summary>
    ''' The members take the implicit values 0 to 9 in declaration order. That order must match the
    ''' native numbering, because State is marshaled straight from the native integer.
    ''' </summary>
    Private Enum WTS_CONNECTSTATE_CLASS
        WTSActive
        WTSConnected
        WTSConnectQuery
        WTSShadow
        WTSDisconnected
        WTSIdle
        WTSListen
        WTSReset
        WTSDown
        WTSInit
    End Enum
    ''' <summary>
    ''' ConnectionState holds display text from GetConnectionState, not the enum value.
    ''' </summary>
    Public Structure strSessionsInfo
        Public SessionID As Integer
        Public StationName As String
        Public ConnectionState As String
    End Structure
End Class
