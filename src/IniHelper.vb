Imports System.Text

Public NotInheritable Class IniHelper

    Shared Sub New()
        ' Chr and Asc of codes from 128 to 255 need code page 1252, which .NET Core only has
        ' once this provider is registered.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Reads a value from a settings file.
    ''' </summary>
    ''' <param name="filePath">Path of the settings file</param>
    ''' <param name="section">Section name</param>
    ''' <param name="key">Key name</param>
    ''' <param name="defaultValue">Value returned when nothing was read</param>
    ''' <returns>The value read, or the default value</returns>
    Public Shared Function ReadIniValue(filePath As String, section As String, key As String, defaultValue As String) As String
        ' The buffer's capacity is passed along as its size, so at most 500 characters are
        ' expected back.
        Dim sb As StringBuilder = New StringBuilder(500)
        NativeMethods.GetPrivateProfileString(section, key, String.Empty, sb, sb.Capacity, filePath)

        Dim retValue As String = sb.ToString()
        ' Any empty result, however it came about, gives back defaultValue instead.
        If Len(retValue) = 0 Then retValue = defaultValue
        Return retValue
    End Function

    ''' <summary>
    ''' Writes a value to a settings file.
    ''' </summary>
    ''' <param name="filePath">Path of the settings file</param>
    ''' <param name="section">Section name</param>
    ''' <param name="key">Key name</param>
    ''' <param name="value">Value to write</param>
    ''' <returns>Returns true if the write did not fail. False otherwise.</returns>
    Public Shared Function WriteIniValue(filePath As String, section As String, key As String, value As String) As Boolean
        ' Only a thrown exception makes this return False, and exceptions of every type are
        ' caught.
        Try
            NativeMethods.WritePrivateProfileString(section, key, value, filePath)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Flips the high bit of each character of a string.
    ''' </summary>
    ''' <param name="text">Input string</param>
    ''' <returns>The transformed string</returns>
    Public Shared Function ToggleHighBitChars(text As String) As String
        Dim code As Integer, i As Integer
        For i = 1 To Len(text)
            ' Codes below 128 gain 128 and codes from 128 up lose it, e.g. "A" (65) becomes
            ' Chr(193), 193 becomes 65 and 128 becomes 0.
            If Asc(Mid(text, i, 1)) < 128 Then code = Asc(Mid(text, i, 1)) + 128 Else If Asc(Mid(text, i, 1)) >= 128 Then code = Asc(Mid(text, i, 1)) - 128
            ' The Mid statement rewrites the local copy of text, so the caller's string stays
            ' unchanged.
            Mid(text, i, 1) = Chr(code)
        Next

        Return text
    End Function
End Class
