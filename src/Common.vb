Imports System.Configuration
Imports System.Data.OleDb
Imports System.Web

Namespace Passwordstate

    Public Class Common

        ''' <summary>
        ''' Sends the browser to the session timeout page, ending the response, when no user is
        ''' signed in.
        ''' </summary>
        Public Shared Sub QuerySessionStatus(ByVal PageURL As String)
            If HttpContext.Current.Session("UserID") Is Nothing Then
                HttpContext.Current.Response.Redirect("/error/sessiontimeout.aspx?URL=" & HttpUtility.UrlEncode(PageURL), True)
            End If
        End Sub

        Public Shared Function ReturnCSSStyling() As String
            Return "<link href=""/css/styles.css"" rel=""stylesheet"" type=""text/css"" />"
        End Function

        ''' <summary>
        ''' Records one row in the DebugInfo table. A failure to record is swallowed, so the
        ''' caller's own error handling goes on.
        ''' </summary>
        Public Shared Sub AddDebugInfoData(ByVal DebugTitle As String, ByVal DebugDetails As String, ByVal DebugType As String)

            Dim myConnection As OleDbConnection = Nothing
            Dim myCommand As OleDbCommand = Nothing

            Try
                myConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                myCommand = New OleDbCommand("INSERT INTO [DebugInfo] (DebugDate, DebugTitle, DebugDetails, DebugType) VALUES (?, ?, ?, ?)", myConnection)

                myConnection.Open()

                myCommand.Parameters.AddWithValue("@DebugDate", DateTime.Now)
                myCommand.Parameters.AddWithValue("@DebugTitle", DebugTitle)
                myCommand.Parameters.AddWithValue("@DebugDetails", DebugDetails)
                myCommand.Parameters.AddWithValue("@DebugType", DebugType)
                myCommand.ExecuteNonQuery()

                myCommand.Dispose()
                myConnection.Dispose()
            Catch ex As Exception
                If myCommand IsNot Nothing Then myCommand.Dispose()
                If myConnection IsNot Nothing Then myConnection.Dispose()
            End Try

        End Sub

    End Class

End Namespace
