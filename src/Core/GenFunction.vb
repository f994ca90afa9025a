Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI

Namespace Cylaza.Sysatro.CAS.Core

    Public Class GenFunction

        ''' <summary>
        ''' This method appends a dated entry to the application's log file (App_Data\Log.txt)
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal Source As String, ByVal Remarks As String)
            Dim logFolder As String = HostingEnvironment.MapPath("~/App_Data")
            Directory.CreateDirectory(logFolder)
            Dim entry As New System.Text.StringBuilder
            entry.AppendLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Message)
            If Source <> "" Then entry.AppendLine("Source : " & Source)
            If Remarks <> "" Then entry.AppendLine("Remarks : " & Remarks)
            If ex IsNot Nothing Then entry.AppendLine(ex.ToString())
            File.AppendAllText(Path.Combine(logFolder, "Log.txt"), entry.ToString())
        End Sub

        ''' <summary>
        ''' This method registers a script that runs after a full and after an asynchronous postback
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RunScript(ByVal Page As Page, ByVal Script As String, ByVal AddScriptTags As Boolean)
            ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), Guid.NewGuid().ToString(), Script, AddScriptTags)
        End Sub

        ''' <summary>
        ''' This method marks each case-insensitive occurrence of Word in Text with bold tags
        ''' </summary>
        ''' <remarks>Text and Word come HTML-encoded; the result is HTML. CssClass is the class of each mark.</remarks>
        Public Shared Function HighlightWord(ByVal Text As String, ByVal Word As String, ByVal CssClass As String) As String
            If String.IsNullOrEmpty(Word) Then Return Text
            ' Entities are matched as a whole so that the word is never marked inside one.
            Return Regex.Replace(Text, "(?<w>" & Regex.Escape(Word) & ")|&#?\w+;", Function(m) If(m.Groups("w").Success, "<b class=""" & CssClass & """>" & m.Value & "</b>", m.Value), RegexOptions.IgnoreCase)
        End Function

    End Class

End Namespace
