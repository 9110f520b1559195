Imports System.IO

Namespace Org.Mentalis.Files
  ''' <summary>
  ''' Reads the values of an INI file, such as an Internet shortcut (.url): a "[Section]" line
  ''' starts a section, "Key=Value" lines hold its values.
  ''' </summary>
  Public Class IniReader
    Private m_szFilename As String

    Public Sub New(ByVal szFile As String)
      m_szFilename = szFile
    End Sub

    ''' <summary>
    ''' The value of key in section, names matched regardless of case; "" when the file, the
    ''' section or the key is missing.
    ''' </summary>
    Public Function ReadString(ByVal section As String, ByVal key As String) As String
      Dim szSection As String = Nothing
      Dim iEquals As Integer
      If Not File.Exists(m_szFilename) Then Return ""
      For Each szLine As String In File.ReadAllLines(m_szFilename)
        szLine = szLine.Trim()
        iEquals = szLine.IndexOf("=")
        If szLine.StartsWith("[") And szLine.EndsWith("]") Then
          szSection = szLine.Substring(1, szLine.Length - 2).Trim()
        ElseIf iEquals > 0 And String.Compare(szSection, section, True) = 0 Then
          If String.Compare(szLine.Substring(0, iEquals).Trim(), key, True) = 0 Then
            Return szLine.Substring(iEquals + 1).Trim()
          End If
        End If
      Next
      Return ""
    End Function
  End Class
End Namespace
