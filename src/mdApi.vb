' Wraps Win32 calls for reading and writing INI-style profile files, and builds the folder path
' for the program's configuration. ReadPrivateProfileString and WritePrivateProfileStringVB pass
' straight through to the ANSI kernel32 functions. The read takes the file first and the section
' last. GetConfigPath returns the roaming application data folder with "GALTAFEN" and a separator
' appended.
Imports System.IO
Imports System.Text

Public Module mdApi
    Private Const S_OK As Integer = 0
    Private Const S_FALSE As Integer = 1
    Private Const E_INVALIDARG As Integer = &H80070057
    Private Const CSIDL_LOCAL_APPDATA As Long = &H1C
    Private Const CSIDL_FLAG_CREATE As Long = &H8000
    Private Const SHGFP_TYPE_CURRENT As Integer = 0
    Private Const SHGFP_TYPE_DEFAULT As Integer = 1
    Private Const MAX_PATH As Integer = 260

    Private Declare Ansi Function SHGetFolderPath Lib "shell32.dll" Alias "SHGetFolderPathA" (ByVal hwndOwner As Long, ByVal nFolder As Long, ByVal hToken As Long, ByVal dwFlags As Long, ByRef pszPath As System.Text.StringBuilder) As Long

    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
    ''' <summary>
    ''' Returns the API's result unchanged: True when the value was written, otherwise False. No
    ''' error detail is kept.
    ''' </summary>
    Public Function WritePrivateProfileStringVB(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
        Dim myRes As Boolean
        myRes = WritePrivateProfileString(lpAppName, lpKeyName, lpString, lpFileName)
        Return myRes
    End Function
    ''' <param name="whatFile">INI file full path</param>
    ''' <param name="whatKey">INI key name</param>
    ''' <param name="whatDef">Default string if key is missing</param>
    ''' <param name="whatSection">INI file section</param>
    ''' <returns>String from INI file</returns>
    Public Function ReadPrivateProfileString(whatFile As String, whatKey As String, whatDef As String, whatSection As String, whatMaxSize As Integer) As String
        Dim myRes As String
        Dim myLen As Integer

        ' A size of 0 means the default buffer of 500 characters. The buffer size caps the value's
        ' length, and the API truncates longer values.
        If whatMaxSize = 0 Then whatMaxSize = 500

        Dim sb As New StringBuilder(whatMaxSize)
        ' When the key or section is missing, the API copies whatDef into the buffer, so the
        ' caller gets the default back.
        myLen = GetPrivateProfileString(whatSection, whatKey, whatDef, sb, whatMaxSize, whatFile)

        myRes = sb.ToString
        Return myRes
    End Function
    Public Function GetConfigPath(ByRef hadErr As Boolean, ByRef errMsg As String) As String
        Dim myAppName As String
        Dim myAppData As String

        ' The separator is appended so a file name can be joined to the result directly.
        myAppName = "GALTAFEN" & System.IO.Path.DirectorySeparatorChar
        ' hadErr and errMsg are always reset to False and empty here and are not changed
        ' afterwards.
        hadErr = False
        errMsg = ""

        myAppData = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        If myAppData.EndsWith(System.IO.Path.DirectorySeparatorChar) = False Then myAppData += System.IO.Path.DirectorySeparatorChar

        myAppData = myAppData & myAppName

        Return myAppData
    End Function
End Module
