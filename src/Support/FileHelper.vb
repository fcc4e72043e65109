' Checks a chosen file name and path before writing, writes text and error lists to files, quotes
' CSV fields and makes timestamped backup copies of existing files. ValidateFileInfo and
' ValidateFileInfoSilent share the same character checks and write probe, report each problem in a
' message box and return False. Only ValidateFileInfo also asks before overwriting an existing
' file. SaveErrorFile gathers messages and hands them to SaveDataToFile, which lets any write
' failure reach the caller.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Support
Public Class FileHelper
    Public Shared Function ValidateFileInfo(filename As String, path As String) As Boolean
        'Make sure there are no invalid characters within the filename and path the user has selected.

        Dim _invalidNameChars As Char() = IO.Path.GetInvalidFileNameChars
        ' The name is checked against the stricter file-name set and the path against the path
        ' set; the first bad character found ends the check.
        Dim _invalidPathChars As Char() = IO.Path.GetInvalidPathChars

        For Each c In _invalidNameChars
            If filename.Contains(c) Then
                MessageBox.Show("This filename contains invalid character " & c & ".  Please correct file name. ", "Invalid Filename ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Next

        For Each c In _invalidPathChars
            If path.Contains(c) Then
                MessageBox.Show("This folder path contains an invalid character " & c & ". Please correct folder. ", "Invalid Folder ", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Return False
            End If
        Next

        Dim returnValue As DialogResult

        'If the file already exists, make sure user wants to overwrite the file
        If File.Exists(path) Then
            ' The default button is No, so pressing Enter keeps the existing file and returns
            ' False.
            returnValue = MessageBox.Show(String.Format("{0} already exist.  Do you want to continue and overwrite the current file?", filename), "Overwrite Existing File", MessageBoxButtons.YesNo,
                MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)

            If returnValue = DialogResult.No Then
                Return False
            End If
        End If

        'Check if user has permission to write to the folder
        Try
            ' The probe opens path itself without appending, so once validation passes any
            ' existing file there holds just the text "Test" until the caller writes again.
            Using writer As StreamWriter = New StreamWriter(path, False)
                writer.Write("Test")
            End Using
        Catch ex As System.IO.IOException
            MessageBox.Show(String.Format("Unable to write to {0}. {1}Error message: {2}.", path, Environment.NewLine, ex.Message), "File Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As UnauthorizedAccessException
            MessageBox.Show(String.Format("Unable to write to {0}. {1}Error message: {2}.", path, Environment.NewLine, ex.Message), "File Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As Exception
            MessageBox.Show(String.Format("Unable to write to {0}. {1}Error message: {2}.", path, Environment.NewLine, ex.Message), "File Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Runs the same checks as ValidateFileInfo minus the overwrite question; invalid characters
    ''' and write failures still raise message boxes.
    ''' </summary>
    Public Shared Function ValidateFileInfoSilent(filename As String, path As String) As Boolean
        'Make sure there are no invalid characters within the filename and path the user has selected.

        Dim _invalidNameChars As Char() = IO.Path.GetInvalidFileNameChars
        Dim _invalidPathChars As Char() = IO.Path.GetInvalidPathChars

        For Each c In _invalidNameChars
            If filename.Contains(c) Then
                MessageBox.Show("This filename contains invalid character " & c & ".  Please correct file name. ", "Invalid Filename ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Next

        For Each c In _invalidPathChars
            If path.Contains(c) Then
                MessageBox.Show("This folder path contains an invalid character " & c & ". Please correct folder. ", "Invalid Folder ", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Return False
            End If
        Next

        'Check if user has permission to write to the folder
        Try
            Using writer As StreamWriter = New StreamWriter(path, False)
                writer.Write("Test")
            End Using
        Catch ex As System.IO.IOException
            MessageBox.Show(String.Format("Unable to write to {0}. {1}Error message: {2}.", path, Environment.NewLine, ex.Message), "File Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As UnauthorizedAccessException
            MessageBox.Show(String.Format("Unable to write to {0}. {1}Error message: {2}.", path, Environment.NewLine, ex.Message), "File Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As Exception
            MessageBox.Show(String.Format("Unable to write to {0}. {1}Error message: {2}.", path, Environment.NewLine, ex.Message), "File Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Overwrites fullPath with dataStr. Both handlers rethrow unchanged, so the result is True on
    ''' success and a failure surfaces as the original exception.
    ''' </summary>
    Public Shared Function SaveDataToFile(dataStr As String, fullPath As String) As Boolean
        Try
            Using writer As StreamWriter = New StreamWriter(fullPath, False)
                writer.Write(dataStr)
            End Using
        Catch ex As IOException
            Throw
        Catch ex As Exception
            Throw
        End Try

        Return True
    End Function

    ''' <summary>
    ''' A comma-separated field: a value holding a comma, quote or line break is quoted, with its
    ''' quotes doubled; any other value is written as it is.
    ''' </summary>
    Public Shared Function CsvField(value As String) As String
        ' Nothing becomes an empty field, the same as an empty string.
        If value Is Nothing Then Return ""
        ' For example a"b becomes "a""b": outer quotes are added and the inner quote is doubled so
        ' a reader can tell it from a field boundary.
        If value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & value.Replace("""", """""") & """"
        End If
        Return value
    End Function

    Public Shared Sub SaveErrorFile(errorDict As Dictionary(Of PayrollError, List(Of String)), filePath As String)
        'Create error file
        Dim _sbError As New Text.StringBuilder(10000)

        ' Messages are written one per line in dictionary enumeration order; keys with empty lists
        ' add nothing, and the keys themselves are never written.
        For Each _key As KeyValuePair(Of PayrollError, List(Of String)) In errorDict
            Dim _message As List(Of String) = _key.Value

            If _message.Count > 0 Then
                For Each _msg As String In _message
                    _sbError.Append(_msg & Environment.NewLine)
                Next
            End If
        Next

        ' An empty dictionary still creates or truncates the file with no content, and write
        ' errors propagate from SaveDataToFile.
        SaveDataToFile(_sbError.ToString, filePath)
    End Sub

    Public Shared Sub BackupFile(fullPath As String)
        Try
            If File.Exists(fullPath) Then
                Dim _filename As String

                Dim _ext As String
                ' Only paths ending in "xls", ignoring case and surrounding spaces, get the xlk
                ' extension, so .xlsx files get bak.
                If fullPath.Trim.ToLower.EndsWith("xls") Then
                    _ext = "xlk"
                Else
                    _ext = "bak"
                End If

                Dim _fileTime As DateTime
                _fileTime = File.GetLastWriteTime(fullPath)
                ' Everything from the last dot onward is dropped; a path with no dot makes
                ' Substring throw, which the handler below rewraps.
                _filename = fullPath.Substring(0, fullPath.LastIndexOf("."))
                ' The pattern removes every character except digits, underscores and lowercase a,
                ' p and m, so slashes, colons, spaces and uppercase letters vanish; a short time
                ' of "2:30 PM" contributes just "230".
                Dim _oregex As New Regex("[^0-9_apm]*")
                Dim _fileModifiedTimeString As String = String.Format("_{0}_{1}", _fileTime.ToShortDateString, _fileTime.ToShortTimeString)
                ' The copy sits beside the original as name_date_time.ext, stamped with the file's
                ' last write time rather than the current time.
                _filename = String.Format("{0}{1}.{2}", _filename, _oregex.Replace(_fileModifiedTimeString, ""), _ext)
                FileCopy(fullPath, _filename)
            End If
        Catch ex As Exception
            ' Any failure, including one from the copy, is rethrown as a plain Exception carrying
            ' only the original message.
            Throw New Exception(String.Format("Unable to create backup File.{0}Error message: {1}", Environment.NewLine, ex.Message))
        End Try
    End Sub
End Class
End Namespace
