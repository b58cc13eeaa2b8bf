Imports System.Configuration
Imports System.Globalization

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Functions the pages share: browser script, logging, session and dates.</summary>
    Public Class GenFunction

        ''' <summary>Runs the script in the browser once the page or the async postback has rendered;
        ''' bOnReady waits for the document to be ready first.</summary>
        Public Sub RunScript(ByVal oPage As Page, ByVal sScript As String, ByVal bOnReady As Boolean)
            If bOnReady Then sScript = "$(function () { " & sScript & " });"
            ScriptManager.RegisterStartupScript(oPage, oPage.GetType(), Guid.NewGuid().ToString("N"), sScript, True)
        End Sub

        ''' <summary>Appends the message and the exception to the log file that web.config names.</summary>
        Public Sub AddToLogFile(ByVal sMessage As String, ByVal ex As Exception, ByVal sUser As String, ByVal sPage As String)
            Dim sPath As String = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("LogFile"))
            IO.File.AppendAllText(sPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2} {3}{4}{5}{4}", Date.Now, sUser, sPage, sMessage, Environment.NewLine, ex))
        End Sub

        ''' <summary>Sends a request without a signed-in user to the sign-in page.</summary>
        Public Sub CheckSession()
            Dim ctx As HttpContext = HttpContext.Current
            If ctx.Session Is Nothing OrElse ctx.Session("UserCode") Is Nothing Then
                ctx.Response.Redirect(ConfigurationManager.AppSettings("SignInPage"), True)
            End If
        End Sub

        Public Function GetDateString(ByVal dDate As Date, ByVal sFormat As String) As String
            Return dDate.ToString(sFormat, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Parses the text in exactly the given format; False when it does not.</summary>
        Public Function ConvertToDate(ByVal sDate As String, ByRef dDate As Date, ByVal sFormat As String) As Boolean
            Return Date.TryParseExact(sDate, sFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dDate)
        End Function

    End Class

End Namespace
