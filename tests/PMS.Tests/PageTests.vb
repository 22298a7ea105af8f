Imports System.Collections.Specialized
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The pages as served by 003_PMS/serve.sh.
''' </summary>
Public Class PageTests
    ''' <summary>
    ''' PMS_WEB_URL overrides the local address when it is set; page names are appended directly, so
    ''' the base must end with a slash.
    ''' </summary>
    Private Shared ReadOnly Site As String = If(Environment.GetEnvironmentVariable("PMS_WEB_URL"), "http://127.0.0.1:8080/")

    Private Shared Function Field(ByVal Html As String, ByVal Name As String) As String
        Return Regex.Match(Html, "id=""" & Name & """ value=""([^""]*)""").Groups(1).Value
    End Function

    <Fact>
    Public Sub DatePicker_Hands_The_Picked_Day_To_FnSetDate()
        Using client As New WebClient
            Dim html As String = client.DownloadString(Site & "DatePicker.aspx")
            Assert.Contains("function fnSetDate", html)
            ' The 15th exists in every month, so this day is valid whenever the test runs.
            Dim day As New Date(Today.Year, Today.Month, 15)
            ' Echoing the page's hidden state fields back lets the postback pass validation; the
            ' argument is the day count since the base date the code subtracts, which is how
            ' Calendar1 is told which day was clicked.
            Dim form As New NameValueCollection From {
                {"__VIEWSTATE", Field(html, "__VIEWSTATE")}, {"__EVENTVALIDATION", Field(html, "__EVENTVALIDATION")},
                {"__EVENTTARGET", "Calendar1"}, {"__EVENTARGUMENT", CStr((day - #1/1/2000#).Days)}}
            Dim reply As String = Encoding.UTF8.GetString(client.UploadValues(Site & "DatePicker.aspx", form))
            ' The reply must call fnSetDate with the picked day in year-month-day form.
            Assert.Contains("fnSetDate('" & day.ToString("yyyy-MM-dd") & "');", reply)
        End Using
    End Sub

    <Fact>
    Public Sub DefaultCockpit_Opens_With_Its_Markup()
        Using client As New WebClient
            ' Only the site root is requested, so this depends on the server's default document.
            Assert.Contains("<h1>PMS Cockpit</h1>", client.DownloadString(Site))
        End Using
    End Sub

    ' The licence stand-in refuses, so the page stops at the check with its alert.
    <Fact>
    Public Sub CostSummary_Stops_At_The_Licence_Check()
        Using client As New WebClient
            Dim html As String = client.DownloadString(Site & "CostSummary.aspx?oid=1&cid=12")
            Assert.Contains("alert('It is failed to get license. : no licence server grants PMS to admin');", html)
            ' No innerText shows nothing past the check was written.
            Assert.DoesNotContain("innerText", html)
        End Using
    End Sub

End Class
