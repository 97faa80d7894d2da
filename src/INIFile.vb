''' <summary>
''' A plain ini file of [section] headers and key=value lines. Each write is saved at once.
''' </summary>
Public Class INIFile

    Private strPath As String
    ''' <summary>
    ''' Section names and keys both match without regard to case, and Flush writes sections and keys
    ''' in the order they were first added.
    ''' </summary>
    Private dicSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal strFilePath As String)
        strPath = strFilePath
        ' If the file is missing, there are no sections, but the path is kept so the first write
        ' creates the file.
        If Not IO.File.Exists(strPath) Then Exit Sub
        Dim dicSection As Dictionary(Of String, String) = Nothing
        For Each strLine As String In IO.File.ReadAllLines(strPath)
            strLine = strLine.Trim
            If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                ' After trimming, "[ a ]" gives section " a ", with the inner spaces kept.
                dicSection = Section(strLine.Substring(1, strLine.Length - 2))
            ElseIf strLine.IndexOf("=") > 0 And Not IsNothing(dicSection) Then
                ' Splits at the first "=", so "a = b=c" gives key "a" and value "b=c"; a repeated
                ' key keeps its last value.
                dicSection(strLine.Substring(0, strLine.IndexOf("=")).Trim) = strLine.Substring(strLine.IndexOf("=") + 1).Trim
            End If
        Next
    End Sub

    Private Function Section(ByVal strSection As String) As Dictionary(Of String, String)
        If Not dicSections.ContainsKey(strSection) Then dicSections(strSection) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Return dicSections(strSection)
    End Function

    Public Function GetString(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        ' Checks directly instead of calling Section, so a read never creates an empty section.
        If dicSections.ContainsKey(strSection) AndAlso dicSections(strSection).ContainsKey(strKey) Then Return dicSections(strSection)(strKey)
        Return strDefault
    End Function

    Public Function GetInteger(ByVal strSection As String, ByVal strKey As String, ByVal intDefault As Integer) As Integer
        Dim intValue As Integer
        ' A missing key yields "", which fails to parse and returns the default.
        If Integer.TryParse(GetString(strSection, strKey, ""), intValue) Then Return intValue
        Return intDefault
    End Function

    Public Function GetBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnDefault As Boolean) As Boolean
        Dim blnValue As Boolean
        If Boolean.TryParse(GetString(strSection, strKey, ""), blnValue) Then Return blnValue
        Return blnDefault
    End Function

    Public Sub WriteString(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        Section(strSection)(strKey) = strValue
        ' Each write rewrites the whole file.
        Flush()
    End Sub

    Public Sub WriteInteger(ByVal strSection As String, ByVal strKey As String, ByVal intValue As Integer)
        WriteString(strSection, strKey, intValue.ToString)
    End Sub

    Public Sub Flush()
        Dim sbdText As New System.Text.StringBuilder
        For Each kvpSection In dicSections
            sbdText.AppendLine("[" & kvpSection.Key & "]")
            For Each kvpKey In kvpSection.Value
                sbdText.AppendLine(kvpKey.Key & "=" & kvpKey.Value)
            Next
        Next
        ' Comments and other lines the constructor skipped are not written back.
        IO.File.WriteAllText(strPath, sbdText.ToString)
    End Sub

End Class
