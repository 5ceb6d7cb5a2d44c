' Reads a named shared-memory section, opened by name from another process, and returns its first
' 101 bytes as a trimmed string to COM callers. Read opens the mapping read-only, maps a view,
' copies it into a byte buffer, releases the view and handle, and builds text from the bytes. No
' state is kept between calls.
Option Explicit On
Imports System
Imports System.Runtime.InteropServices

<ComVisibleAttribute(True)> _
Public Interface ITMS200_Memory
    Function Get_ReadLength() As Integer
    Function Read(ByVal strSM As String) As String

End Interface

<ClassInterface(ClassInterfaceType.AutoDispatch), ComVisible(True)> _
Public Class TMS200_Memory
    Implements ITMS200_Memory

    Private Declare Function MapViewOfFile Lib "kernel32" (ByVal hFileMappingObject _
            As Integer, ByVal dwDesiredAccess As Integer, ByVal dwFileOffsetHigh As _
            Integer, ByVal dwFileOffsetLow As Integer, _
            ByVal dwNumberOfBytesToMap As Integer) As IntPtr

    Private Declare Function OpenFileMapping Lib "kernel32" Alias _
            "OpenFileMappingA" (ByVal dwDesiredAccess As Integer, ByVal _
            bInheritHandle As Boolean, ByVal lpName As String) As Integer

    Private Declare Function UnmapViewOfFile Lib "kernel32" _
            (ByVal lpBaseAddress As IntPtr) As Integer

    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As _
            Integer

    Private Declare Function GetLastError Lib "kernel32" () As Integer

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure HeapList
        <VBFixedString(255)> _
        Public strData As String
        Public pCount As Integer
    End Structure

    Const READ_LENGTH As Integer = 93

    ''' <summary>
    ''' Both the open and the view request read access only.
    ''' </summary>
    Const SECTION_MAP_READ As Integer = &H4
    Const FILE_MAP_READ As Integer = SECTION_MAP_READ
    Const ERROR_ALREADY_EXISTS As Integer = &HB7

    <ComVisible(True)> _
    Public Function Get_ReadLength() As Integer Implements ITMS200_Memory.Get_ReadLength

        Return READ_LENGTH

    End Function


    <ComVisible(True)> _
    Public Function Read(ByVal strSM As String) As String Implements ITMS200_Memory.Read

        ' The upper bound of 100 gives 101 bytes, and UBound + 1 is used as both the view size and
        ' the copy length.
        Dim OutStructure(100) As Byte
        Dim NewHandle As Integer
        Dim Index As Integer
        Dim SMData As IntPtr

        Dim Text As String

        Read = ""

        ' A runtime error skips to the next statement, so a failure returns the initial empty
        ' string to the caller.
        On Error Resume Next

        NewHandle = OpenFileMapping(FILE_MAP_READ, False, strSM)
        ' Mapping proceeds only when the handle is nonzero and the last error is not
        ' ERROR_ALREADY_EXISTS.
        If NewHandle And Not (GetLastError = ERROR_ALREADY_EXISTS) Then
            SMData = MapViewOfFile(NewHandle, FILE_MAP_READ, 0, 0, UBound(OutStructure) + 1)
            If SMData <> IntPtr.Zero Then
                Marshal.Copy(SMData, OutStructure, 0, UBound(OutStructure) + 1)
                UnmapViewOfFile(SMData)
                For Index = 0 To UBound(OutStructure)
                    ' Chr turns each byte into one character.
                    Text = Text & Chr(OutStructure(Index))
                Next
                Text = Trim(Text)
                Read = Text
            End If

        End If
        ' Runs on every path, even when OpenFileMapping returned zero.
        CloseHandle(NewHandle)

    End Function

End Class
