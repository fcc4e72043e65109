' Turns an INI-style text file into a dictionary of sections, each holding a dictionary of
' entries, and writes that structure back. Section keys are the trimmed heading lines with their
' brackets, and entry keys are lowercased, so the Retrieve functions must be passed names in that
' form. LoadINIDictionary gathers every duplicate or malformed line into one exception. Comment
' lines are stored as entries whose key and value are the whole line, so WriteINIDictionary puts
' them back. The configuration-string methods read and overwrite raw text without parsing it.
Namespace Support
Public Class INI_SharedFileHander
#Region "Readers"  'General Note:  None of these get a raw string.  They get VALUES from a raw string. 
    ''' <summary>
    ''' Returns the trimmed value, or an empty string when the section or key is missing, so a
    ''' missing key looks the same as an empty value.
    ''' </summary>
    Public Shared Function RetrieveBaseValue(ByVal sectionName As String, ByVal key As String, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) As String
        If iniDictionary.ContainsKey(sectionName) AndAlso iniDictionary(sectionName).ContainsKey(key) Then
            Return iniDictionary(sectionName)(key).Trim
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Looks in sectionName first and falls back to hierarchicalSectionName only when the key is
    ''' absent there; a key present in sectionName with an empty value still wins.
    ''' </summary>
    Public Shared Function RetrieveHierarchicalValue(ByVal sectionName As String, ByVal hierarchicalSectionName As String, ByVal key As String, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) As String
        If iniDictionary.ContainsKey(sectionName) AndAlso iniDictionary(sectionName).ContainsKey(key) Then
            Return iniDictionary(sectionName)(key).Trim
        ElseIf iniDictionary.ContainsKey(hierarchicalSectionName) AndAlso iniDictionary(hierarchicalSectionName).ContainsKey(key) Then
            Return iniDictionary(hierarchicalSectionName)(key).Trim
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns the value of the first key that target begins with, in the dictionary's enumeration
    ''' order. Target is not lowercased here, so it must arrive lowercase; with keys "pay" and
    ''' "payroll", target "payroll1" matches both and whichever comes first wins.
    ''' </summary>
    Public Shared Function RetrieveStartsWithBaseValue(ByVal sectionName As String, ByVal target As String, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) As String
        If iniDictionary.ContainsKey(sectionName) Then
            For Each kvp As KeyValuePair(Of String, String) In iniDictionary(sectionName)
                If target.StartsWith(kvp.Key.ToLower) Then
                    Return iniDictionary(sectionName)(kvp.Key).Trim
                End If
            Next kvp
        End If
        Return ""
    End Function
#End Region

    Public Shared Function LoadCurrentConfigurationString(ByVal configFilePath As String) As String
        If Not IO.File.Exists(configFilePath) Then
            Throw New IO.IOException($"{configFilePath} does not exist.{Environment.NewLine}The CorporateV10.txt File must exist in order to continue. ")
        End If
        Dim original As String
        Using sr As New System.IO.StreamReader(configFilePath)
            original = sr.ReadToEnd
        End Using
        Return original
    End Function

    ''' <summary>
    ''' Replaces the whole contents of an existing file; a missing file throws instead of being
    ''' created.
    ''' </summary>
    Public Shared Sub RestoreCurrentConfigurationString(ByVal configFilePath As String, ByVal configurationString As String)
        If Not IO.File.Exists(configFilePath) Then
            Throw New IO.IOException($"{configFilePath} does not exist.{Environment.NewLine}The CorporateV10.txt File must exist in order to continue. ")
        End If
        Using streamWriter As New IO.StreamWriter(configFilePath)
            streamWriter.Write(configurationString)
        End Using
    End Sub

    ''' <summary>
    ''' Throws ArgumentException for a null or empty path and IOException for a missing file before
    ''' reading starts.
    ''' </summary>
    Public Shared Function LoadINIDictionary(ByVal iniFilePath As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim result As New Dictionary(Of String, Dictionary(Of String, String))

        If String.IsNullOrEmpty(iniFilePath) Then
            Throw New ArgumentException("The CorporateV10.txt path is required")
        End If

        If Not IO.File.Exists(iniFilePath) Then
            Throw New IO.IOException($"{iniFilePath} does not exist.{Environment.NewLine}The CorporateV10.txt File must exist in order to continue. ")
        End If

        ' Each bad line is appended here, numbered by errorCount, and the full list is thrown
        ' after the file is read.
        Dim msg As String = $"CorporateV10.txt File contains the following duplicate or incorrectly formatted information:{Environment.NewLine}{Environment.NewLine}"
        Dim errorCount As Integer = 0

        Dim lineFromFile, key As String
        ' Names the section receiving entries; empty means no valid section is open, so entries
        ' seen then count as errors.
        Dim currentTopKey As String = ""
        Dim lineNumber As Integer = 0

        Using sr As New System.IO.StreamReader(iniFilePath)
            Try
                Do While sr.Peek() <> -1
                    lineFromFile = sr.ReadLine()
                    lineNumber += 1

                    If lineFromFile.Trim.Length > 0 Then

                        ' Only an untrimmed line starting with a bracket is a heading, so an
                        ' indented heading is not recognised as one.
                        If lineFromFile.StartsWith("[") Then
                            If Not result.ContainsKey(lineFromFile.Trim) Then
                                result.Add(lineFromFile.Trim, New Dictionary(Of String, String))
                                currentTopKey = lineFromFile.Trim
                            Else
                                ' A repeated heading closes the current section, so every entry
                                ' after it until the next new heading is also reported.
                                currentTopKey = ""
                                errorCount += 1
                                msg += $"{vbTab}{errorCount}.  Line number {lineNumber}: {lineFromFile.Trim}{Environment.NewLine}"
                            End If
                        ElseIf lineFromFile.Trim.StartsWith(";") Then
                            If currentTopKey.Length > 0 Then
                                If Not result.Item(currentTopKey).ContainsKey(lineFromFile.Trim) Then
                                    result.Item(currentTopKey).Add(lineFromFile.Trim, lineFromFile.Trim)
                                Else
                                    errorCount += 1
                                    msg += $"{vbTab}{errorCount}.  Line number {lineNumber}: {lineFromFile.Trim}{Environment.NewLine}"
                                End If
                            Else
                                errorCount += 1
                                msg += $"{vbTab}{errorCount}.  Line number {lineNumber}: {lineFromFile.Trim}{Environment.NewLine}"
                            End If
                        ElseIf lineFromFile.Trim.Contains("=") Then
                            If currentTopKey.Length > 0 Then
                                ' Splits at the first equals sign: "Path = a=b" gives key "path"
                                ' and value "a=b"; lowercasing makes "Name=1" and "name=2"
                                ' collide.
                                key = lineFromFile.Substring(0, lineFromFile.IndexOf("=")).ToLower.Trim
                                If Not result.Item(currentTopKey).ContainsKey(key) Then
                                    result.Item(currentTopKey).Add(key, lineFromFile.Substring(lineFromFile.IndexOf("=") + 1).Trim)
                                Else
                                    errorCount += 1
                                    msg += $"{vbTab}{errorCount}.  Line number {lineNumber}: {lineFromFile.Trim}{Environment.NewLine}"
                                End If
                            Else
                                errorCount += 1
                                msg += $"{vbTab}{errorCount}.  Line number {lineNumber}: {lineFromFile.Trim}{Environment.NewLine}"
                            End If
                        Else
                            errorCount += 1
                            msg += $"{vbTab}{errorCount}.  Line number {lineNumber}: {lineFromFile.Trim}{Environment.NewLine}"
                        End If
                    End If
                Loop

                ' Thrown only after the whole file is scanned, so no partial dictionary is ever
                ' returned.
                If errorCount > 0 Then
                    If errorCount = 1 Then
                        msg += $" {Environment.NewLine}You must correct this item before continuing.{Environment.NewLine}"
                    Else
                        msg += $"{Environment.NewLine}You must correct these items before continuing.{Environment.NewLine}"
                    End If
                    Throw New Exception(msg)
                End If

            Catch ex As Exception
                Throw
            Finally
                sr.Close()
            End Try
        End Using

        Return result
    End Function
    Public Shared Sub WriteINIDictionary(ByVal iniFilePath As String, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)))
        If String.IsNullOrEmpty(iniFilePath) Then
            Throw New ArgumentException("Path is required")
        End If

        ' Clears the read-only attribute so the StreamWriter below can overwrite the file.
        Dim fi As New IO.FileInfo(iniFilePath)
        If fi.Exists AndAlso fi.IsReadOnly Then
            fi.IsReadOnly = False
        End If

        ' An empty dictionary leaves the file's contents untouched, though its read-only flag is
        ' already cleared.
        If iniDictionary.Count = 0 Then Exit Sub

        Using sw As IO.StreamWriter = New IO.StreamWriter(iniFilePath, False)
            Dim lookup As Dictionary(Of String, String)
            For Each kvp As KeyValuePair(Of String, Dictionary(Of String, String)) In iniDictionary
                sw.WriteLine(kvp.Key)                                    ' write the [heading] of each section out.
                lookup = kvp.Value
                If lookup.Count > 0 Then
                    For Each item As KeyValuePair(Of String, String) In lookup    ' write any nameValue or comments
                        ' Comments go out as the bare line, others as key=value, so a round trip
                        ' keeps comments but writes lowercase keys without spacing around the
                        ' equals sign.
                        If item.Key.StartsWith(";") Then
                            sw.WriteLine(item.Key)
                        Else
                            sw.WriteLine($"{item.Key}={item.Value}")
                        End If
                    Next
                End If
                sw.WriteLine()
            Next kvp
        End Using
    End Sub
End Class
End Namespace
