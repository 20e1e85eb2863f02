Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Security
Imports System.Web.Configuration
Imports System.Net.Mail

Public Class bradatroUtiltiyLog

    Public globConn As New System.Data.SqlClient.SqlConnection(WebConfigurationManager.ConnectionStrings("broadcastImageConnectionString").ConnectionString)


    ' *************************Begin of selectLogInfo *****************************************
    Public Function selectLogInfo() As DataSet
        Dim daGet As SqlClient.SqlDataAdapter
        Dim conn As SqlClient.SqlConnection

        '  *****Open Database connection
        conn = globConn

        ' ******Get the records in the table and put them in a DataSet
        Dim my_DS As New DataSet
        Try
            daGet = New SqlClient.SqlDataAdapter("bigSelectLogInfo", conn)
            daGet.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
            daGet.Fill(my_DS)

        Catch ex As Exception
            Throw New ApplicationException("Data error. CartUtil-ViewCart")
        End Try

        ' '************ End of functional part

        '*** Return the data in a dataset
        Return my_DS
    End Function

    '*************************** Begin insert of Log info UserLogInfo
    Public Function InsertUserLogInfo(ByVal userLogName As String, _
                                    ByVal userPassword As String, _
                                    ByVal userName As String, _
                                    ByVal userType As Char, _
                                    ByVal userActive As Char) As Boolean

        Dim conn As SqlClient.SqlConnection
        Dim cmdPut As SqlClient.SqlCommand
        '  *=*=*=*=*=*=*=*=* open db connection
        conn = globConn
        cmdPut = New SqlClient.SqlCommand("spInsertUserLogInfo", conn)


        '*** Update the database
        Try

            ' *** Set a text command for updating this data
            cmdPut.CommandType = System.Data.CommandType.StoredProcedure

            ' *** Add a parameter ==> not involving any ID value

            cmdPut.Parameters.Add(New SqlClient.SqlParameter("@userLogName", userLogName))
            cmdPut.Parameters.Add(New SqlClient.SqlParameter("@userPassword", userPassword))
            cmdPut.Parameters.Add(New SqlClient.SqlParameter("@userName", userName))
            cmdPut.Parameters.Add(New SqlClient.SqlParameter("@userType", userType))
            cmdPut.Parameters.Add(New SqlClient.SqlParameter("@userActive", userActive))

            ' *** Open the DB connection ==> APPLICATION SPECIFIC
            conn.Open()
            cmdPut.ExecuteNonQuery()        ' *** Execute the update
            ' '*** Close the DB connection
            conn.Close()
            conn = Nothing

        Catch ex As Exception
            '==== End of the body of the functionality
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
            End If

            Throw New ApplicationException("Data error. cartUtil-CartUpdate")

        End Try

        Return True
    End Function
    ' **************** End of Function

    '=================================== Function to UPDATE UserLogInfo data
    Public Function updateUserLogInfo(ByVal userLogName As String, _
                                        ByVal userPassword As String, _
                                        ByVal userName As String, _
                                        ByVal userType As Char, _
                                        ByVal userActive As Char, _
                                        ByVal userCreatedOn As DateTime, _
                                        ByVal userID As Decimal) As Boolean


        '' *** Define a database connection (Our Block of code)
        Dim conn As SqlClient.SqlConnection
        Dim cmdUpdate As SqlClient.SqlCommand


        ' *** Open the DB connection (this block is ALWAYS generic
        conn = globConn

        '**   "sp" = stored procedure ==> Set it to a CMD object
        cmdUpdate = New SqlClient.SqlCommand("spUpdateUserLogInfo", conn)

        ' *** Update the database
        Try
            '***** Open connection to DB
            If (conn.State = ConnectionState.Closed) Then
                conn.Open()
            End If

            ' *** Set a text command for updating this data
            cmdUpdate.CommandType = System.Data.CommandType.StoredProcedure

            ' *** The next line specifies that there are 6 parameters!!!
            '*** Add the MULTIPLE parameters     ==> APPLICATION SPECIFIC
            cmdUpdate.Parameters.Add(New SqlClient.SqlParameter("@userLogName", userLogName))
            cmdUpdate.Parameters.Add(New SqlClient.SqlParameter("@userPassword", userPassword))
            cmdUpdate.Parameters.Add(New SqlClient.SqlParameter("@userName", userName))
            cmdUpdate.Parameters.Add(New SqlClient.SqlParameter("@userType", userType))
            cmdUpdate.Parameters.Add(New SqlClient.SqlParameter("@userActive", userActive))

            cmdUpdate.Parameters.Add(New SqlClient.SqlParameter("@userId", userID))


            cmdUpdate.ExecuteNonQuery()     ' Run Command against database to update
        Catch ex As Exception
            '==== End of the body of the functionality
            ' *** Close the DB connection
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
                conn = Nothing
            End If
            Return False
        End Try

        ' *** Close the DB connection
        If (conn.State = ConnectionState.Open) Then
            conn.Close()
            conn = Nothing
        End If


        Return True
    End Function


    ' *********************************************** End of updateUserLogInfo 

    '*************************** Begin of the deleteUeerLogInfoByID
    Public Function deleteUeerLogInfoByID(ByVal userID As Decimal) As Boolean

        ' *** Define a database connection (Our Block of code)
        Dim conn As SqlClient.SqlConnection
        Dim cmdDelete As SqlClient.SqlCommand

        '== Initialize the database
        conn = globConn


        '**   "sp" = stored procedure ==> Set it to a CMD object
        cmdDelete = New SqlClient.SqlCommand("spDeleteUserByID", conn)

        ' *** Update the database
        ' *** here, I need to open the connection first
        If (conn.State = ConnectionState.Closed) Then
            conn.Open()
        End If


        ' *** Set a text command for adding the values
        cmdDelete.CommandType = System.Data.CommandType.StoredProcedure

        '*** Add the MULTIPLE parameters     ==> APPLICATION SPECIFIC
        cmdDelete.Parameters.Add(New SqlClient.SqlParameter("@userID", SqlDbType.Decimal))
        cmdDelete.Parameters("@userID").Value = userID


        Try
            cmdDelete.ExecuteNonQuery()     ' Run Command against database to delete
        Catch ex As Exception
            ' *** Close the DB connection
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
                conn = Nothing
            End If
            Return False
        End Try

        ' *** Close the DB connection
        If (conn.State = ConnectionState.Open) Then
            conn.Close()
            conn = Nothing
        End If

        Return True
    End Function
    ' *******************end of deleteUeerLogInfoByID

    '************************Begin of selectUserInfoByID
    Public Function selectUserInfoByID(ByVal userID As Decimal) As DataSet

        Dim conn As SqlClient.SqlConnection
        Dim daGet As SqlClient.SqlDataAdapter

        '  *****Open Database connection
        conn = globConn


        ' ******Get the records in the table and put them in a DataSet
        Dim myDs2 As New DataSet
        Try
            daGet = New SqlClient.SqlDataAdapter("spSelectUserByUserID", conn)
            daGet.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@userID", SqlDbType.Decimal))
            daGet.SelectCommand.Parameters("@userID").Value = userID
            daGet.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
            daGet.Fill(myDs2)

        Catch ex As Exception
            Throw New ApplicationException("Data error. CartUtil-ViewCart")

        End Try

        '*** Return the data in a dataset

        Return myDs2
    End Function
    '***************************************** end of selectUserInfoByID

    Public Function userAuthenticate(ByVal name As String, _
        ByVal password As String) As Boolean

        '' *** Define a database connection (Our Block of code)
        Dim conn As SqlClient.SqlConnection
        Dim cmdAuth As SqlClient.SqlCommand


        ' *** Open the DB connection (this block is ALWAYS generic
        conn = globConn

        '**   "sp" = stored procedure ==> Set it to a CMD object
        cmdAuth = New SqlClient.SqlCommand("spSelectAuthenticateUser", conn)

        Dim myCount As Decimal = New Decimal

        ' *** here, I need to open the connection first
        If (conn.State = ConnectionState.Closed) Then
            conn.Open()
        End If

        cmdAuth.CommandType = System.Data.CommandType.StoredProcedure

        '*** Add the MULTIPLE parameters     ==> APPLICATION SPECIFIC
        cmdAuth.Parameters.Add(New SqlClient.SqlParameter("@name", SqlDbType.VarChar))
        cmdAuth.Parameters("@name").Value = name
        cmdAuth.Parameters.Add(New SqlClient.SqlParameter("@password", SqlDbType.VarChar))
        cmdAuth.Parameters("@password").Value = password
        '*** Add the MULTIPLE parameters     ==> APPLICATION SPECIFIC
        cmdAuth.Parameters.Add(New SqlClient.SqlParameter("@myCount", SqlDbType.Decimal))
        cmdAuth.Parameters("@myCount").Direction = ParameterDirection.Output

        Try
            cmdAuth.ExecuteNonQuery()     ' Run Command against database
            myCount = cmdAuth.Parameters("@myCount").Value


        Catch ex As Exception
            ' *** Close the DB connection
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
                conn = Nothing
            End If
            Return False
        End Try

        ' *** Close the DB connection
        If (conn.State = ConnectionState.Open) Then
            conn.Close()
            conn = Nothing
        End If
        If myCount = 0 Then
            Return False
        Else
            Return True
        End If


    End Function
    Public Function getUserLogID(ByVal userLogName As String, _
    ByVal userPassword As String) As Decimal

        '' *** Define a database connection (Our Block of code)
        Dim conn As SqlClient.SqlConnection
        Dim cmdAuth As SqlClient.SqlCommand


        ' *** Open the DB connection (this block is ALWAYS generic
        conn = globConn

        '**   "sp" = stored procedure ==> Set it to a CMD object
        cmdAuth = New SqlClient.SqlCommand("spSelectUserLogID", conn)

        Dim userLogID As Decimal = New Decimal

        ' *** here, I need to open the connection first
        If (conn.State = ConnectionState.Closed) Then
            conn.Open()
        End If

        cmdAuth.CommandType = System.Data.CommandType.StoredProcedure

        '*** Add the MULTIPLE parameters     ==> APPLICATION SPECIFIC
        cmdAuth.Parameters.Add(New SqlClient.SqlParameter("@name", SqlDbType.VarChar))
        cmdAuth.Parameters("@name").Value = userLogName
        cmdAuth.Parameters.Add(New SqlClient.SqlParameter("@password", SqlDbType.VarChar))
        cmdAuth.Parameters("@password").Value = userPassword
        '*** Add the MULTIPLE parameters     ==> APPLICATION SPECIFIC
        cmdAuth.Parameters.Add(New SqlClient.SqlParameter("@myCount", SqlDbType.Decimal))
        cmdAuth.Parameters("@myCount").Direction = ParameterDirection.Output

        Try
            cmdAuth.ExecuteNonQuery()     ' Run Command against database
            userLogID = cmdAuth.Parameters("@myCount").Value


        Catch ex As Exception
            ' *** Close the DB connection
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
                conn = Nothing
            End If
            Return 0
        End Try

        ' *** Close the DB connection
        If (conn.State = ConnectionState.Open) Then
            conn.Close()
            conn = Nothing
        End If

        Return userLogID

    End Function

    Public Overloads Function eMailer(ByVal eTo As String, ByVal eMsg As String, ByVal subject As String, ByVal urgent As Short) As Boolean

        Dim smtp As New SmtpClient
        Dim myMsg As MailMessage
        Try
            smtp.Host = WebConfigurationManager.AppSettings.Item("SmtpServer")
            Dim eFrom As String = "admin@" & smtp.Host
            myMsg = New MailMessage(eFrom, eTo, subject, "<table border=1 cellpadding='0' bgColor='#F7F7DE' cellspacing='0'>" & _
                "<tr><td bgColor='White'><img src='" & WebConfigurationManager.AppSettings.Item("imageFolderUrl") & "header.gif'></td></tr>" & _
                "<tr><td><br>Dear User: below is included link information from a BroadCast Image Admin group.</td></tr>" & _
                "<tr><td><br><br>" & eMsg & "</td></tr></table>")

            myMsg.IsBodyHtml = True

            smtp.Send(myMsg)
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Overloads Function eMailer(ByVal eTo As String) As Boolean

        Dim pWd As String = ""
        pWd = findPasswordUsingEmail(eTo)
        If pWd <> "False" Then
            Dim smtp As New SmtpClient
            Dim myMsg As MailMessage
            Try
                smtp.Host = WebConfigurationManager.AppSettings.Item("SmtpServer")
                Dim eFrom As String = "admin@" & smtp.Host
                Dim eSub As String = "User Password Information"

                myMsg = New MailMessage(eFrom, eTo, eSub, "<table border=1 cellpadding='0' bgColor='#F7F7DE' cellspacing='0'>" & _
                    "<tr><td bgColor='White'><img src='" & WebConfigurationManager.AppSettings.Item("imageFolderUrl") & "header.gif'></td></tr>" & _
                    "<tr><td><br>Dear User: below is included your user information per your request.</td></tr>" & _
                    "<tr><td><br><br>User Name = " & eTo & "<br>Password = " & pWd & "</td></tr></table>")

                myMsg.IsBodyHtml = True

                smtp.Send(myMsg)
                Return True

            Catch ex As Exception
                Return False

            End Try
        Else
            Return False

        End If
    End Function

    Public Overloads Function eMailer(ByVal eTo As String, ByVal eMsg As String) As Boolean

        Dim smtp As New SmtpClient
        Dim myMsg As MailMessage
        Try
            smtp.Host = WebConfigurationManager.AppSettings.Item("SmtpServer")
            Dim eFrom As String = "admin@" & smtp.Host
            Dim eSub As String = "File Upload From BroadCast Image Admin"
            myMsg = New MailMessage(eFrom, eTo, eSub, "<table border=1 cellpadding='0' bgColor='#F7F7DE' cellspacing='0'>" & _
                "<tr><td bgColor='White'><img src='" & WebConfigurationManager.AppSettings.Item("systemImageFolderUrl") & "header.gif'></td></tr>" & _
                "<tr><td>The following file has been uploaded to our server<br>" & eMsg & _
                "</td></tr><tr><td><br><br></td></tr></table>")

            myMsg.IsBodyHtml = True

            smtp.Send(myMsg)
            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function
    Public Overloads Function eMailer(ByVal eTo As String, ByVal eMsg As String, ByVal eAttach As String) As Boolean

        Dim smtp As New SmtpClient
        Dim myMsg As MailMessage
        Dim a As Attachment
        Try
            smtp.Host = WebConfigurationManager.AppSettings.Item("SmtpServer")
            Dim eFrom As String = "admin@" & smtp.Host
            Dim eSub As String = "File Attachment From BroadCast Image Admin"

            myMsg = New MailMessage(eFrom, eTo, eSub, "<table border=1 cellpadding='0' bgColor='#F7F7DE' cellspacing='0'>" & _
                "<tr><td bgColor='White'><img src='" & WebConfigurationManager.AppSettings.Item("systemImageFolderUrl") & "header.gif'></td></tr>" & _
                "<tr><td>The following file has been processed<br>" & eMsg & _
                "</td></tr><tr><td><br><br></td></tr></table>")

            a = New Attachment(eAttach)
            myMsg.Attachments.Add(a)

            myMsg.IsBodyHtml = True

            smtp.Send(myMsg)
            a.Dispose()
            Return True
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function findPasswordUsingEmail(ByVal eMail As String) As String
        ' *** Define a database connection (Our Block of code)
        Dim cmdSelect As SqlClient.SqlCommand
        Dim conn As SqlClient.SqlConnection

        '== Initialize the database
        Dim password As String = ""

        ' *** Open the DB connection (this block is ALWAYS generic
        conn = globConn


        '**   "sp" = stored procedure ==> Set it to a CMD object
        cmdSelect = New SqlClient.SqlCommand("spSelectPasswordByEmail", conn)

        ' *** here, I need to open the connection first
        If (conn.State = ConnectionState.Closed) Then
            conn.Open()
        End If

        ' *** Set a text command for adding the values
        cmdSelect.CommandType = System.Data.CommandType.StoredProcedure

        '*** Add the MULTIPLE parameters     ==> APPLICATION SPECIFIC
        cmdSelect.Parameters.Add(New SqlClient.SqlParameter("@userName", SqlDbType.VarChar))
        cmdSelect.Parameters("@userName").Value = eMail

        cmdSelect.Parameters.Add(New SqlClient.SqlParameter("@password", SqlDbType.VarChar, 50))
        cmdSelect.Parameters("@password").Direction = ParameterDirection.Output


        Try
            cmdSelect.ExecuteNonQuery()     ' Run Command against database
            password = cmdSelect.Parameters("@password").Value


        Catch ex As Exception
            ' *** Close the DB connection
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
                conn = Nothing
            End If
            Return False
        End Try

        ' *** Close the DB connection
        If (conn.State = ConnectionState.Open) Then
            conn.Close()
            conn = Nothing
        End If

        Return password

    End Function

    Public Sub logOut()
        FormsAuthentication.SignOut()
    End Sub

End Class
