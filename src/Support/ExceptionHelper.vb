' Turns an exception and its chain of inner exceptions into readable text, shows it in an error
' box, and can post the details as form fields to a remote error service. DisplayException is the
' entry point. When asked, it calls SubmitErrorDetailsToZalnevel. That method builds the report
' through CreateReadableErrorMessageWithStackTrace, which calls ExceptionInfo once per exception
' level and indents each level by INDENT_WIDTH spaces.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Reflection
Imports System.Web
Imports CorporateV10.BusinessLayer

Namespace Support
Friend NotInheritable Class ExceptionHelper
    ''' <summary>
    ''' Spaces added per nesting level, so the first inner exception is indented 5 spaces and the
    ''' second 10.
    ''' </summary>
    Private Const INDENT_WIDTH As Integer = 5

    Public Sub New()

    End Sub

    Friend Shared Sub DisplayException(ByVal title As String, ByVal ex As Exception, ByVal formName As String, ByVal context As String, Optional ByVal labelText As String = "", Optional ByVal submitToZalnevel As Boolean = False)
        If String.IsNullOrEmpty(labelText) = True Then
            ' With no label supplied, the first line of the box is the title and the exception
            ' message joined by " -- ".
            labelText = title & " -- " & ex.Message
        End If

        MessageBox.Show(labelText & Environment.NewLine & Environment.NewLine &
            String.Format("[{0}.{1}]", formName, context) & Environment.NewLine &
            ex.ToString,
            title, MessageBoxButtons.OK, MessageBoxIcon.Error)

        If submitToZalnevel = True Then
            Try
                SubmitErrorDetailsToZalnevel(formName, ex, context)
            Catch submitEx As Exception
                ' A failed submission is shown through this same method without the submit flag,
                ' so the recursion stops after one level, and the original labelText is kept.
                DisplayException("[Submit Error] " & title, submitEx, formName, "SubmitErrorDetailsToZalnevel", labelText)
            End Try
        End If
    End Sub

    Friend Shared Sub SubmitErrorDetailsToZalnevel(ByVal formName As String, ByVal ex As Exception, ByVal context As String)
        If String.IsNullOrEmpty(formName) Then
            Throw New ArgumentNullException("formName")
        End If

        If ex Is Nothing Then
            Throw New ArgumentNullException("ex")
        End If

        If String.IsNullOrEmpty(context) Then
            Throw New ArgumentNullException("context")
        End If

        ' Nothing is sent when InstallmentKey is empty, though the argument checks above still
        ' throw first.
        If String.IsNullOrEmpty(EtlSharedClass.InstallmentKey) = False Then
            Dim postData As New NameValueCollection()

            Dim thisAssemblyName As AssemblyName = Assembly.GetEntryAssembly.GetName
            ' The id is the key with its dashes removed, cut to the first eight characters; a key
            ' shorter than eight characters after that makes Substring throw.
            Dim bamId As String = EtlSharedClass.InstallmentKey.Replace("-", String.Empty).Substring(0, 8)

            postData.Add("BamID", bamId)
            postData.Add("ExceptionType", HttpUtility.UrlEncode(ex.GetType.ToString))
            postData.Add("FormName", HttpUtility.UrlEncode(formName))
            postData.Add("ProcedureName", HttpUtility.UrlEncode(context))
            postData.Add("AppName", HttpUtility.UrlEncode(thisAssemblyName.Name))
            postData.Add("VersionMajor", thisAssemblyName.Version.Major.ToString)
            postData.Add("VersionMinor", thisAssemblyName.Version.Minor.ToString)
            postData.Add("VersionBuild", thisAssemblyName.Version.Revision.ToString)
            ' Angle brackets are stripped from the report text before it is URL-encoded.
            postData.Add("ExceptionInfo", HttpUtility.UrlEncode(ExceptionHelper.CreateReadableErrorMessageWithStackTrace(ex, context).Replace("<", "").Replace(">", "")))

            Using web As New WebClient
                web.UploadValues("http://errors.example/Errors/ErrorEntry.aspx", postData)
            End Using
        End If
    End Sub

    Private Shared Function ExceptionInfo(ByVal ex As Exception, ByVal context As String, ByVal indentLevel As Integer) As String
        If ex Is Nothing Then
            Throw New ArgumentNullException("ex")
        End If

        Dim info As String = String.Empty
        Dim indentSpaces As String = String.Empty

        If indentLevel > 0 Then
            indentSpaces = New String(" "c, INDENT_WIDTH * indentLevel)
        End If

        ' Context is written only at level 0, so inner exceptions that are passed the same context
        ' don't repeat it.
        If String.IsNullOrEmpty(context) = False AndAlso indentLevel = 0 Then
            ' Only show context on very first exception
            info &= indentSpaces & "***** " & context & " *****" & ControlChars.CrLf & ControlChars.CrLf
        End If

        info &= indentSpaces & "[" & ex.GetType.ToString & "]" & vbCrLf & indentSpaces & ex.Message
        If String.IsNullOrEmpty(ex.StackTrace) = False Then
            ' Each line break in the stack trace is followed by the indent, so every trace line
            ' lines up under the message.
            info &= ControlChars.CrLf & indentSpaces & ex.StackTrace.Replace(vbCrLf, vbCrLf & indentSpaces)
        End If

        Return info
    End Function

    Private Shared Function CreateReadableErrorMessageWithStackTrace(ByVal ex As Exception, ByVal context As String) As String
        If ex Is Nothing Then
            Throw New ArgumentNullException("ex")
        End If

        Dim currentLevel As Integer = 0
        Dim result As String = ExceptionInfo(ex, context, currentLevel)

        Dim innerException As Exception = ex.InnerException
        While innerException IsNot Nothing
            ' The 100-dash separator is indented to the level of the exception above it, and the
            ' level then rises so the inner exception sits one step deeper.
            result &= ControlChars.CrLf & New String(" "c, currentLevel * INDENT_WIDTH)
            result &= New String("-"c, 100) & ControlChars.CrLf
            currentLevel += 1

            result &= ExceptionInfo(innerException, context, currentLevel)
            innerException = innerException.InnerException
        End While

        Return result
    End Function
End Class
End Namespace
