''' <summary>
''' The "[key]=value" lines of the update ini files, which the ribbon add-in reads and writes too.
''' </summary>
Public Module UpdateIniRoutines

    ''' <summary>The value after "[key]=", or "" when the file or the key is missing.</summary>
    Public Function GetValueFromUpdateIni(ByVal Key As String, ByVal IniPath As String) As String
        If Not IO.File.Exists(IniPath) Then Return ""
        Dim Marker As String = "[" & Key & "]="
        For Each IniLine As String In IO.File.ReadAllLines(IniPath)
            Dim Position As Integer = IniLine.IndexOf(Marker, StringComparison.Ordinal)
            If Position >= 0 Then Return IniLine.Substring(Position + Marker.Length)
        Next
        Return ""
    End Function

    ''' <summary>Replaces the key's line or adds one, creating the file; written in UTF-16 as the add-in writes it.</summary>
    Public Sub WriteValueToIni(ByVal IniPath As String, ByVal Key As String, ByVal Value As String)
        Dim Marker As String = "[" & Key & "]="
        Dim IniLines As New List(Of String)
        If IO.File.Exists(IniPath) Then IniLines.AddRange(IO.File.ReadAllLines(IniPath))
        Dim Index As Integer = IniLines.FindIndex(Function(IniLine) IniLine.Contains(Marker))
        If Index >= 0 Then
            IniLines(Index) = Marker & Value
        Else
            IniLines.Add(Marker & Value)
        End If
        IO.File.WriteAllLines(IniPath, IniLines, Text.Encoding.Unicode)
    End Sub

    ''' <summary>
    ''' True when the web version is newer. Dotted versions compare by their numbers, so 1.0.10
    ''' is newer than 1.0.9; any other text compares as text.
    ''' </summary>
    Public Function IsNewerVersion(ByVal WebVersion As String, ByVal CurrentVersion As String) As Boolean
        Dim Web As Version = Nothing
        Dim Current As Version = Nothing
        If Version.TryParse(WebVersion, Web) AndAlso Version.TryParse(CurrentVersion, Current) Then Return Web > Current
        Return WebVersion > CurrentVersion
    End Function

    ''' <summary>
    ''' Creates Documents\BradeRia Files\Updates\Updates&lt;year&gt;.ini with the five libraries
    ''' of this updater's year at 1.0.0. The year leads the program's name, as in 2022DaltaZa.
    ''' </summary>
    Public Sub CreateNewUpdateIni()
        Dim VersionYear As String = Reflection.Assembly.GetExecutingAssembly().GetName().Name.Substring(0, 4)
        Dim UpdatesFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BradeRia Files\Updates\"
        IO.Directory.CreateDirectory(UpdatesFolder)
        For Each Library As String In {"ParameterXfmr", "AddIns", "Bridge", "FormGraph", "Ribbon"}
            WriteValueToIni(UpdatesFolder & "Updates" & VersionYear & ".ini", VersionYear & Library, "1.0.0")
        Next
    End Sub

End Module
