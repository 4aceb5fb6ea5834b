' Prepares session state for a page that reports the screen width through script. On the first
' load it puts the styling text into the head literal. When the request comes from the navigation
' tree, it also decrypts the list id carried in the SortSeed query value into the session. The
' list's name is then fetched only if the current user can reach the list directly or through a
' security group, and it is stored in the session. A lookup that finds no name redirects to a
' permissions error page.
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports Passwordstate

Partial Class passwords_shared_default_getscreenwidth
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected Shadows ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' This block runs only on the first request and is skipped on postbacks.
        If Page.IsPostBack = False Then

            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
            litHead.Text = Environment.NewLine & Common.ReturnCSSStyling()

            If Request.QueryString("FromNavTree") = "True" Then
                ' Navigating from the tree clears any previously selected password, so it does not
                ' carry over to the new list.
                Session.Remove("PasswordID")

                'If a sort seed was passed in, store this 
                If Request.QueryString("SortSeed") <> "" Then
                    ' The SortSeed value is decrypted with Crypto.XORDecryption before it is
                    ' stored. A missing or empty value selects list "0" instead.
                    Session("PasswordListID") = Crypto.XORDecryption("9119", Request.QueryString("SortSeed"))
                Else
                    Session("PasswordListID") = "0"
                End If
            End If

            'Lets store the name of the Password List in the Session object too. 
            If Session("PasswordListID") <> "0" Then
                ' A value of "0" means no list is selected, so the name lookup and its access
                ' check run only for a real list id.
                Session("PasswordList") = ReturnPasswordListName(CInt(Session("PasswordListID")))
            End If

        End If

    End Sub

    Public Shared Function ReturnPasswordListName(ByVal PasswordListID As Integer) As String

        Dim PasswordListName As String = ""
        Dim thisSqlStatement As String = ""
        Dim returnVal As String = ""
        Dim myConnection As OleDbConnection = Nothing
        Dim myCommand As OleDbCommand = Nothing
        Dim myReader As OleDbDataReader = Nothing

        Try
            ' The OLE DB provider name is prepended to the configured connection string, so that
            ' string must not carry its own Provider entry.
            myConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            myCommand = New OleDbCommand(thisSqlStatement, myConnection)

            myConnection.Open()

            thisSqlStatement = "SELECT PasswordLists.PasswordList "
            thisSqlStatement += "FROM [PasswordListsACL] "
            thisSqlStatement += "INNER JOIN [UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
            thisSqlStatement += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
            ' Each half of the UNION grants the list in a different way: the first through a
            ' direct user entry in the ACL, the second through membership in a security group
            ' named in the ACL. UNION also drops the duplicate row when both apply.
            thisSqlStatement += "WHERE (PasswordLists.PasswordListID = ?) AND (UserAccounts.UserID = ?) "
            thisSqlStatement += "UNION "
            thisSqlStatement += "SELECT PasswordLists.PasswordList "
            thisSqlStatement += "FROM [PasswordListsACL] "
            thisSqlStatement += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
            thisSqlStatement += "INNER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
            thisSqlStatement += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroupsMembership.SecurityGroupID = SecurityGroups.SecurityGroupID "
            thisSqlStatement += "WHERE (PasswordLists.PasswordListID = ?) AND (SecurityGroupsMembership.UserID = ?) "

            myCommand = New OleDbCommand(thisSqlStatement, myConnection)
            ' OLE DB binds ? placeholders by position and ignores these names. The four values
            ' must therefore stay in this order: list id then user id, once for each half of the
            ' UNION.
            myCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            myCommand.Parameters.AddWithValue("@UserID", HttpContext.Current.Session("UserID"))
            myCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            myCommand.Parameters.AddWithValue("@UserID", HttpContext.Current.Session("UserID"))

            myReader = myCommand.ExecuteReader()

            If myReader.HasRows = True Then

                ' If several rows come back, the name from the last row read is the one kept.
                While myReader.Read

                    PasswordListName = myReader("PasswordList")

                End While

            End If

            myReader.Dispose()
            myCommand.Dispose()
            myConnection.Dispose()

            'Just double check this User should be able to select the passed in Password List if they got this far
            If PasswordListName = "" Then
                ' With endResponse False execution continues, so the method still returns the
                ' empty name, and Page_Load stores it in the session.
                HttpContext.Current.Response.Redirect("/error/insufficientpermissionsfolder.aspx", False)
            End If

        Catch ex As Exception
            ' Release whatever was opened before the failure.
            If myReader IsNot Nothing Then myReader.Dispose()
            If myCommand IsNot Nothing Then myCommand.Dispose()
            If myConnection IsNot Nothing Then myConnection.Dispose()

            If ex.Message = "RedirectException" Or ex.Message = "Padding is invalid and cannot be removed." Then
                If returnVal.ToString = "" Then
                    ' For example, the redirect target becomes
                    ' /error/dataintegrityerror.aspx?method=ReturnPasswordListName.
                    returnVal = "/error/dataintegrityerror.aspx?method=" & System.Reflection.MethodInfo.GetCurrentMethod.Name
                End If

                HttpContext.Current.Response.Redirect(returnVal, True)
            Else
                ' Any other error is recorded in the session and in the debug log. The method then
                ' returns whatever name had been read before the failure, usually "".
                HttpContext.Current.Session("ErrorCode") = ex.Message.ToString
                HttpContext.Current.Session("stacktrace") = ex.StackTrace.ToString
                Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message.ToString & ", StackTrace = " & ex.StackTrace.ToString, "Error")
            End If
        End Try

        Return PasswordListName

    End Function

End Class
