''' <summary>
''' Declares Win32 calls for INI-file access, window-redraw locking and thread pausing; VB Declare
''' marshals these strings as ANSI.
''' </summary>
Module Winapi32
    ''' <summary>
    ''' lpReturnedString must be preallocated to nSize characters. The return value is the count
    ''' copied, so callers trim to it.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Passing IntPtr.Zero releases the lock.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32.dll" (ByVal hWndLock As IntPtr) As Boolean
    Public Declare Sub Sleep Lib "kernel32.dll" Alias "Sleep" (ByVal Milliseconds As Integer)
End Module
