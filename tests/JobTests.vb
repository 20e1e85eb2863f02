Imports System.IO
Imports System.Net.Http
Imports Xunit

' Drives the site that ./run.sh started, through jobs.ashx, as a browser or a script would.
Public Class JobTests
    ''' <summary>
    ''' One HttpClient is shared by every test.
    ''' </summary>
    Shared ReadOnly Client As New HttpClient

    Shared Function Request(query As String) As HttpResponseMessage
        ' The SITE environment variable is the handler's address. The query is appended exactly as
        ' given, and .Result blocks until the response arrives.
        Return Client.GetAsync(Environment.GetEnvironmentVariable("SITE") & "?" & query).Result
    End Function

    Shared Function Job(query As String) As String
        ' EnsureSuccessStatusCode throws on any non-success status, so a job that fails on the
        ' server fails the test. Otherwise the body is returned as text.
        Return Request(query).EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
    End Function

    ' Adds a user with a new log-in name, password pw<name> and e-mail <name>@example.org; gives the name.
    Shared Function AddUser() As String
        ' The "N" format gives 32 hex digits with no hyphens. This makes each name unique, so
        ' later assertions can look for it as a plain substring.
        Dim name = "u" & Guid.NewGuid().ToString("N")
        Assert.Equal("True", Job($"job=add&userLogName={name}&userPassword=pw{name}&userName={name}@example.org&userType=A&userActive=Y"))
        Return name
    End Function

    Shared Function UserID(name As String, password As String) As String
        ' The ID comes back as text and is passed on unchanged as the userID value of the select,
        ' update and delete jobs.
        Return Job($"job=userid&userLogName={name}&userPassword={password}")
    End Function

    Shared Function MailTo(address As String) As String
        ' Messages are read from the "new" folder under MAIL_DIR. Single throws unless exactly one
        ' delivered message carries the X-RcptTo header for the address, which is why each mail
        ' test uses a fresh address.
        Dim delivered = Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("MAIL_DIR"), "new"))
        Return delivered.Select(AddressOf File.ReadAllText).Single(Function(message) message.Contains("X-RcptTo: " & address))
    End Function

    <Fact>
    Sub AddedUserIsListed()
        Dim name = AddUser()
        Assert.Contains($"<userLogName>{name}</userLogName>", Job("job=list"))
    End Sub

    <Fact>
    Sub SelectByIDGivesThatUserAlone()
        Dim name = AddUser(), other = AddUser()
        Dim row = Job("job=select&userID=" & UserID(name, "pw" & name))
        Assert.Contains($"<userLogName>{name}</userLogName>", row)
        ' The two users have distinct GUID-based names, so the other name should not appear
        ' anywhere in the selected row.
        Assert.DoesNotContain(other, row)
    End Sub

    <Fact>
    Sub UpdateChangesTheUser()
        Dim name = AddUser(), id = UserID(name, "pw" & name)
        ' userCreatedOn is sent with the update, but the test checks only the log name, password
        ' and active flag.
        Assert.Equal("True", Job($"job=update&userLogName=new{name}&userPassword=new&userName={name}@example.org&userType=B&userActive=N&userCreatedOn=2020-01-01&userID={id}"))
        Dim row = Job("job=select&userID=" & id)
        Assert.Contains($"<userLogName>new{name}</userLogName>", row)
        Assert.Contains("<userPassword>new</userPassword>", row)
        Assert.Contains("<userActive>N</userActive>", row)
    End Sub

    <Fact>
    Sub DeleteRemovesTheUser()
        Dim name = AddUser()
        Assert.Equal("True", Job("job=delete&userID=" & UserID(name, "pw" & name)))
        ' After the delete, the name must be absent from the whole list, not just from one column.
        Assert.DoesNotContain(name, Job("job=list"))
    End Sub

    <Fact>
    Sub AuthenticateNeedsTheRightPassword()
        Dim name = AddUser()
        Assert.Equal("True", Job($"job=authenticate&name={name}&password=pw{name}"))
        Assert.Equal("False", Job($"job=authenticate&name={name}&password=wrong"))
    End Sub

    <Fact>
    Sub UserIDIsZeroForAWrongPassword()
        Dim name = AddUser()
        Assert.True(CDec(UserID(name, "pw" & name)) > 0)
        ' A correct password must give an ID above zero, while a wrong one gives the text "0"
        ' rather than an empty body.
        Assert.Equal("0", UserID(name, "wrong"))
    End Sub

    <Fact>
    Sub PasswordIsFoundByEmail()
        Dim name = AddUser()
        Assert.Equal("pw" & name, Job($"job=password&eMail={name}@example.org"))
        ' An e-mail address with no stored user gives "False" instead of a password.
        Assert.Equal("False", Job("job=password&eMail=nobody@example.org"))
    End Sub

    <Fact>
    Sub MessageWithSubjectArrives()
        Dim address = Guid.NewGuid().ToString("N") & "@example.org"
        Assert.Equal("True", Job($"job=mail&eTo={address}&eMsg=hello&subject=News&urgent=1"))
        Dim message = MailTo(address)
        Assert.Contains("Subject: News", message)
        Assert.Contains("<br><br>hello</td>", message)
    End Sub

    <Fact>
    Sub ReminderCarriesTheStoredPassword()
        Dim name = AddUser()
        Assert.Equal("True", Job($"job=reminder&eTo={name}@example.org"))
        Dim message = MailTo(name & "@example.org")
        Assert.Contains("Subject: User Password Information", message)
        Assert.Contains($"Password = pw{name}<", message)
        ' A reminder to an address with no stored user sends nothing and returns "False".
        Assert.Equal("False", Job("job=reminder&eTo=nobody@example.org"))
    End Sub

    <Fact>
    Sub UploadNoticeArrives()
        Dim address = Guid.NewGuid().ToString("N") & "@example.org"
        Assert.Equal("True", Job($"job=upload&eTo={address}&eMsg=report.txt"))
        Assert.Contains("uploaded to our server<br>report.txt", MailTo(address))
    End Sub

    <Fact>
    Sub FileArrivesAsAttachment()
        Dim address = Guid.NewGuid().ToString("N") & "@example.org"
        Dim file = Path.GetTempFileName()
        ' The file holds the test's own address, so the Base64 of its ASCII bytes found in the
        ' message ties the attachment to this test.
        System.IO.File.WriteAllText(file, address)
        Assert.Equal("True", Job($"job=attach&eTo={address}&eMsg=report.txt&eAttach={file}"))
        Dim message = MailTo(address)
        Assert.Contains("Subject: File Attachment From BroadCast Image Admin", message)
        Assert.Contains("filename=" & Path.GetFileName(file), message)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(address)), message)
        ' Pointing eAttach at a file that does not exist must make the server answer with a
        ' non-success status.
        Assert.False(Request($"job=attach&eTo={address}&eMsg=report.txt&eAttach={file}.missing").IsSuccessStatusCode)
    End Sub

    <Fact>
    Sub SignOutExpiresTheCookie()
        Dim cookie = Request("job=logout").Headers.GetValues("Set-Cookie").Single()
        ' Group 1 captures the expires attribute's value up to the next semicolon.
        Dim expires = Text.RegularExpressions.Regex.Match(cookie, "expires=([^;]+)").Groups(1).Value
        Assert.Contains("AUTH=;", cookie)
        ' An empty AUTH value with an expiry in the past tells the browser to discard the cookie.
        Assert.True(DateTimeOffset.Parse(expires) < DateTimeOffset.Now)
    End Sub
End Class
