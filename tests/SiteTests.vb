Imports System.Net
Imports AutoprovLibs.v2.Structures.Sync
Imports Xunit

''' <summary>
''' Through the running site: ./test serves a copy of the site folder, with this project's
''' config.ini, at SITE_URL.
''' </summary>
<Collection("database")>
Public Class SiteTests
    ''' <summary>
    ''' SITE_URL overrides the local default; the value must end in a slash, because GetPage appends
    ''' paths such as "index.aspx" directly to it.
    ''' </summary>
    Public Shared ReadOnly SiteUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8090/")

    ''' <summary>
    ''' GetResponse throws a WebException for error statuses, so a failing page fails the test
    ''' before any header assertion runs; callers dispose the response with Using.
    ''' </summary>
    Private Shared Function GetPage(ByVal path As String) As HttpWebResponse
        Return CType(WebRequest.Create(SiteUrl & path).GetResponse(), HttpWebResponse)
    End Function

    <Fact>
    Public Sub BeginRequest_StoresTheLicence_ThatSrvAspxAnswersWith()
        ' srv.aspx reads the licence that Global_BeginRequest stored; the stand-in refuses, and the
        ' refusal comes back encrypted (its saltKey is empty) as the whole data.bin body.
        Dim request As New AutoprovLibs.v2.Structures.Sync.SyncRequest With {.TargetServer = "any"}
        Dim client As New WebClient()
        ' The request is serialized with the same flag and Nothing argument that later deserialize
        ' the response body.
        Dim body As Byte() = client.UploadData(SiteUrl & "srv.aspx?master_sync", "POST", HelpersObnorelPublic.Data.SerializeObject(request, True, Nothing))
        Assert.Equal("application/octet-stream", client.ResponseHeaders("Content-Type"))
        Assert.Equal("attachment; filename=data.bin", client.ResponseHeaders("Content-Disposition"))
        ' The header is checked against the byte count actually received, not a fixed number.
        Assert.Equal(body.Length.ToString(), client.ResponseHeaders("Content-Length"))
        Dim answer As SyncResponse = HelpersObnorelPublic.Data.DeserializeObject(Of SyncResponse)(body, True, Nothing)
        ' Assert.Single fails unless the response carries exactly one error.
        Assert.Equal(ErrorType.MASTER_SYNC_IS_DISABLED, Assert.Single(answer.Errors).Type)
    End Sub

    <Fact>
    Public Sub DatabaseCheck_FollowsConfigIni_AndFailsWhenNoDatabaseAnswers()
        HelpersAutoprov.Application.SetDbConnectionsII(True)
        Assert.Contains("Database=autoprov_test", HelpersObnorelPublic.SQL2.ConnectionString)
        Assert.True(HelpersObnorelPublic.SQL2.DbIsAccessible())
        ' The original string is restored in Finally, so tests that run after this one in the
        ' "database" collection keep a working connection even when an assertion fails.
        Dim saved As String = HelpersObnorelPublic.SQL2.ConnectionString
        Try
            ' If the string lacks "Port=3306", Replace changes nothing, and the False assertion
            ' below then fails.
            HelpersObnorelPublic.SQL2.ConnectionString = saved.Replace("Port=3306", "Port=1")
            Assert.False(HelpersObnorelPublic.SQL2.DbIsAccessible())
        Finally
            HelpersObnorelPublic.SQL2.ConnectionString = saved
        End Try
    End Sub

    <Fact>
    Public Sub AspxResponses_CarryNoCacheHeaders()
        Using response As HttpWebResponse = GetPage("index.aspx")
            Assert.Contains("no-cache", response.Headers("Cache-Control"))
            Assert.Contains("no-store", response.Headers("Cache-Control"))
            Assert.Equal("no-cache", response.Headers("Pragma"))
        End Using
    End Sub

    <Fact>
    Public Sub IndexAspx_AnswersWithItsPage()
        Using response As HttpWebResponse = GetPage("index.aspx")
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Dim html As String = New IO.StreamReader(response.GetResponseStream()).ReadToEnd()
            Assert.Contains("<!DOCTYPE html>", html)
            ' The attribute order and quoting must match the page markup exactly.
            Assert.Contains("<form method=""post"" action=""index.aspx"" id=""form1"">", html)
        End Using
    End Sub
End Class
