' The start of the site: runs the job that the request names on a bradatroUtiltiyLog, with the request's values.
Public Class JobHandler
    Implements IHttpHandler

    ''' <summary>
    ''' IsReusable returns False, so ASP.NET does not reuse this handler instance for a later
    ''' request.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Params merges the query string, form fields, cookies and server variables, so each value
        ' can arrive by GET or by POST.
        Dim q = context.Request.Params
        Dim log As New bradatroUtiltiyLog
        Dim result As Object = Nothing
        ' A missing or unknown job name matches no case and leaves result as Nothing.
        Select Case q("job")
            Case "list" : result = log.selectLogInfo()
            Case "add" : result = log.InsertUserLogInfo(q("userLogName"), q("userPassword"), q("userName"), q("userType"), q("userActive"))
            Case "update" : result = log.updateUserLogInfo(q("userLogName"), q("userPassword"), q("userName"), q("userType"), q("userActive"), q("userCreatedOn"), q("userID"))
            Case "delete" : result = log.deleteUeerLogInfoByID(q("userID"))
            Case "select" : result = log.selectUserInfoByID(q("userID"))
            Case "authenticate" : result = log.userAuthenticate(q("name"), q("password"))
            Case "userid" : result = log.getUserLogID(q("userLogName"), q("userPassword"))
            Case "password" : result = log.findPasswordUsingEmail(q("eMail"))
            ' The mail, reminder, upload and attach jobs differ only in how many request values
            ' they pass to eMailer.
            Case "mail" : result = log.eMailer(q("eTo"), q("eMsg"), q("subject"), q("urgent"))
            Case "reminder" : result = log.eMailer(q("eTo"))
            Case "upload" : result = log.eMailer(q("eTo"), q("eMsg"))
            Case "attach" : result = log.eMailer(q("eTo"), q("eMsg"), q("eAttach"))
            Case "logout" : log.logOut()
        End Select
        ' A DataSet is written to the response as XML. Any other result goes through Write as its
        ' text, so a Boolean True reaches the caller as "True".
        If TypeOf result Is DataSet Then
            CType(result, DataSet).WriteXml(context.Response.Output)
        Else
            context.Response.Write(result)
        End If
    End Sub
End Class
