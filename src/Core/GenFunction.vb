Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Date, script and log helpers that the pages share.</summary>
    Public Class GenFunction
        ''' <summary>Reads text written in exactly the given format into value.</summary>
        Public Sub ConvertToDate(ByVal text As String, ByRef value As Date, ByVal format As String)
            value = Date.ParseExact(text, format, CultureInfo.InvariantCulture)
        End Sub

        Public Function GetDateString(ByVal value As Date, ByVal format As String) As String
            Return value.ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Has the browser run the script once the page or the partial postback has loaded.</summary>
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal addScriptTags As Boolean)
            ScriptManager.RegisterStartupScript(page, page.GetType(), script, script, addScriptTags)
        End Sub

        ''' <summary>Appends the time, the message, the two texts and the exception to the error log that Web.config names.</summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal text1 As String, ByVal text2 As String)
            Dim logPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("ErrorLogPath"))
            File.AppendAllText(logPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2} {3}{4}{5}{4}", Now, message, text1, text2, Environment.NewLine, ex))
        End Sub
    End Class
End Namespace
