''' <summary>
''' Reads and writes the program's INI files: plain text with [Section] headers and Key=Value lines,
''' named without their extension and kept in the application's folder. Section and key names match
''' whatever their case. An IO failure throws.
''' </summary>
Public Module modIni

    ''' <summary> Valore della chiave, o vstrDefault se mancano file, sezione o chiave </summary>
    Public Function IniGet(ByVal vstrFile As String, ByVal vstrSection As String, ByVal vstrKey As String, ByVal vstrDefault As String) As String
        Dim strPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, vstrFile & ".ini")
        If Not IO.File.Exists(strPath) Then Return vstrDefault
        Dim bInSection As Boolean = False
        For Each strLine As String In IO.File.ReadAllLines(strPath)
            Dim s As String = strLine.Trim
            Dim i As Integer = s.IndexOf("="c)
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                bInSection = String.Equals(s.Substring(1, s.Length - 2).Trim, vstrSection, StringComparison.OrdinalIgnoreCase)
            ElseIf bInSection AndAlso i > 0 AndAlso String.Equals(s.Substring(0, i).Trim, vstrKey, StringComparison.OrdinalIgnoreCase) Then
                Return s.Substring(i + 1).Trim
            End If
        Next
        Return vstrDefault
    End Function

    ''' <summary>
    ''' Changes the key's line in place; a missing key is added at the end of its section, a missing
    ''' section (or file) at the end of the file. Every other line stays as it was.
    ''' </summary>
    Public Sub IniSet(ByVal vstrFile As String, ByVal vstrSection As String, ByVal vstrKey As String, ByVal vstrValue As String)
        Dim strPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, vstrFile & ".ini")
        Dim lines As New List(Of String)
        If IO.File.Exists(strPath) Then lines.AddRange(IO.File.ReadAllLines(strPath))
        Dim strNew As String = vstrKey.Trim & "=" & vstrValue.Trim
        Dim bInSection As Boolean = False
        Dim iInsert As Integer = -1
        For n As Integer = 0 To lines.Count - 1
            Dim s As String = lines(n).Trim
            Dim i As Integer = s.IndexOf("="c)
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                bInSection = String.Equals(s.Substring(1, s.Length - 2).Trim, vstrSection, StringComparison.OrdinalIgnoreCase)
                If bInSection Then iInsert = n + 1
            ElseIf bInSection AndAlso i > 0 AndAlso String.Equals(s.Substring(0, i).Trim, vstrKey, StringComparison.OrdinalIgnoreCase) Then
                lines(n) = strNew
                IO.File.WriteAllLines(strPath, lines)
                Return
            ElseIf bInSection AndAlso s.Length > 0 Then
                iInsert = n + 1
            End If
        Next
        If iInsert < 0 Then
            lines.Add("[" & vstrSection.Trim & "]")
            iInsert = lines.Count
        End If
        lines.Insert(iInsert, strNew)
        IO.File.WriteAllLines(strPath, lines)
    End Sub

End Module
