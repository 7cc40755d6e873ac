Imports System.Runtime.InteropServices

Module modUtility
    Private Const strUnknown As String = "Unknown"
    ''' <summary>
    ''' Size of the read buffer. A value longer than 79 characters comes back cut short, as the API
    ''' keeps one place for its terminator.
    ''' </summary>
    Private Const constMaxStringSize As Integer = 80
    ''' <summary>
    ''' A bare name; the profile API resolves a name without a path against the Windows directory,
    ''' not the working directory.
    ''' </summary>
    Public strDefaultIni As String = "quavarix.ini"
    'Windows API Functions to Read and Write to .ini Configuration File
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias _
                    "WritePrivateProfileStringA" (ByVal lpApplicationName _
                    As String, ByVal lpKeyName As String, ByVal lpString  _
                    As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' ANSI entry points, so text is converted to the system code page in both directions.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias _
                    "GetPrivateProfileStringA" (ByVal lpApplicationName _
                    As String, ByVal lpKeyName As String, ByVal lpDefault  _
                    As String, ByVal lpReturnedString As String, ByVal nSize  _
                    As Integer, ByVal lpFileName As String) As Integer

    ' Primal Code
    Function GetDouble(ByRef strSection As String, ByRef strToken As String, ByRef _
strDefault As String, Optional ByVal strIniFileName As String = strUnknown) As Double
        ' Passing the literal text "Unknown" as the file name also selects strDefaultIni.
        If (strIniFileName = strUnknown) Then
            strIniFileName = strDefaultIni
        End If
        ' Runs before the read so a missing key is written to the file first. The read then
        ' returns either the stored value or that default.
        WriteDefault(strSection, strToken, strDefault, strIniFileName)
        Dim strValue As String
        strValue = Space(constMaxStringSize)
        GetPrivateProfileString(strSection, strToken, strDefault, strValue, Len(strValue), strIniFileName)
        ' Val reads leading digits with a period as decimal point and stops at the first other
        ' character, so "12.5" gives 12.5 and a non-numeric entry gives 0.
        GetDouble = Val(strValue)
    End Function
    Function GetString(ByRef strSection As String, ByRef strToken As String, ByRef _
strDefault As String, Optional ByVal strIniFileName As String = strUnknown) As String
        If (strIniFileName = strUnknown) Then
            strIniFileName = strDefaultIni
        End If
        WriteDefault(strSection, strToken, strDefault, strIniFileName)
        Dim strValue As String
        strValue = Space(constMaxStringSize)
        GetPrivateProfileString(strSection, strToken, strDefault, strValue, Len(strValue), strIniFileName)
        strValue = Trim(strValue)
        ' Trim strips the unused space padding. Left then drops the one character still at the
        ' end, the terminator written after the value.
        GetString = Left(strValue, Len(strValue) - 1)
    End Function

    Sub WriteToken(ByRef strSection As String, ByRef strToken As String, ByRef _
strValue As String, Optional ByVal strIniFileName As String = strUnknown)
        If (strIniFileName = strUnknown) Then
            strIniFileName = strDefaultIni
        End If
        WritePrivateProfileString(strSection, strToken, strValue, strIniFileName)
    End Sub
    Sub WriteDouble(ByRef strSection As String, ByRef strToken As String, ByRef _
strValue As String, Optional ByVal strIniFileName As String = strUnknown)
        If (strIniFileName = strUnknown) Then
            strIniFileName = strDefaultIni
        End If
        ' Writes the text unchanged; no number formatting is done here.
        WritePrivateProfileString(strSection, strToken, strValue, strIniFileName)
    End Sub

    Private Function WriteDefault(ByRef strSection As String, ByVal strToken As _
String, ByRef strDefault As String, Optional ByVal strIniFilename As String _
= strUnknown) As Double
        If (strIniFilename = strUnknown) Then
            strIniFilename = strDefaultIni
        End If
        Dim strNoEntry As String
        strNoEntry = "NoEntry"
        ' "NoEntry" marks a missing key, so a key whose stored text is exactly "NoEntry" is
        ' overwritten with the default too. Any other existing value is never replaced.
        If (GetTempString(strSection, strToken, strNoEntry, strIniFilename) = _
strNoEntry) Then
            WriteToken(strSection, strToken, strDefault, strIniFilename)
        End If
    End Function

    Private Function GetTempString(ByRef strSection As String, ByRef strToken As  _
String, ByRef strDefault As String, Optional ByVal strIniFilename As _
String = strUnknown) As String
        If (strIniFilename = strUnknown) Then
            strIniFilename = strDefaultIni
        End If
        Dim strValue As String
        strValue = Space(constMaxStringSize)
        GetPrivateProfileString(strSection, strToken, strDefault, _
strValue, Len(strValue), strIniFilename)
        strValue = Trim(strValue)
        GetTempString = Left(strValue, Len(strValue) - 1)
    End Function

    ''' <summary>
    ''' Makes a synchronous service call with no SynchronizationContext on the calling thread and
    ''' puts the thread's context back afterwards. Works around Mono's HttpWebRequest: when a call
    ''' reuses a kept-alive connection, the request can be sent on the calling thread, and the wait
    ''' for the reply (an await without ConfigureAwait(False)) then resumes on that thread's context.
    ''' On a WinForms UI thread, blocked in the call, that never runs, so the call waits out its
    ''' time-out even though the service has answered.
    ''' </summary>
    Friend Function WithoutSynchronizationContext(Of T)(serviceCall As Func(Of T)) As T
        Dim context As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Try
            Return serviceCall()
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(context)
        End Try
    End Function
End Module
