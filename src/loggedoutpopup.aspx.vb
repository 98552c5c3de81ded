' Builds the logged-out popup on its first load. It injects the shared CSS and applies the
' branding title and logo from the custom dialog options. It then removes the current user from
' the application-wide active-user and last-activity lists, abandons the session and expires the
' session cookie. The login button's postback only registers a startup script that calls the
' client-side LogBackIn function.
Imports System.Web
Imports System.Web.UI
Imports System.Web.Configuration
Imports System.Threading
Imports System.Data.SqlClient
Imports Telerik.Web.UI


Public Class loggedoutpopup
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            litHead.Text = Environment.NewLine & Passwordstate.Common.ReturnCSSStyling()

            Dim rowDialogOptions As DataRow

            Dim dtDialogOptions As DataTable = Passwordstate.SystemSetting.QueryCustomDialogOptions()

            ' Each row is applied in turn, so with several rows the last one's title wins; the
            ' logo changes only when a row names a file, otherwise the markup's src stays.
            For Each rowDialogOptions In dtDialogOptions.Rows

                If rowDialogOptions("DialogTitle") <> "" Then

                    BrandingLabel1.Text = rowDialogOptions("DialogTitle")
                    BrandingLabel2.Text = rowDialogOptions("DialogTitle")
                    BrandingLabel3.Text = rowDialogOptions("DialogTitle")

                Else

                    BrandingLabel1.Text = "Passwordstate"
                    BrandingLabel2.Text = "Passwordstate"
                    BrandingLabel3.Text = "Passwordstate"

                End If

                If rowDialogOptions("DialogLogoFileName") <> "" Then

                    Logo.Attributes("src") = "/images/logos/" & rowDialogOptions("DialogLogoFileName").ToString

                End If

            Next

            dtDialogOptions.Dispose()

            ' A missing user ID compares equal to an empty string under late-bound VB comparison,
            ' so sessions without a user skip the cleanup.
            If HttpContext.Current.Session("UserID") <> "" Then

                Dim activeUsers As List(Of String) = HttpContext.Current.Application("ActiveUsers")

                If activeUsers IsNot Nothing Then

                    ' Application state is shared by all concurrent requests, so changes to the
                    ' list happen under the application lock.
                    Application.Lock()

                    activeUsers.Remove(Session("UserID"))

                    Application.UnLock()

                End If

                ' We need to do session counts here incase they log into another web-server in a Farm Config, which will then log them back in again/
                ' Very frustrating situation
                Dim sessionList As List(Of String) = HttpContext.Current.Application("LastActiveSessionTime")

                If sessionList IsNot Nothing Then

                    Application.Lock()

                    ' Matching is by substring, so every entry whose text contains the ID is
                    ' removed; an ID of 12 also matches text containing 123.
                    sessionList.RemoveAll(Function(x) x.Contains(Session("UserID")))

                    Application.UnLock()

                End If

            End If

            ' Now abandon session and clear cookie
            Session.Abandon()

            ' Abandon does not clear the browser's cookie; sending it with yesterday's expiry
            ' makes the browser drop it, so the next request starts a new session.
            Dim expiredCookie As New HttpCookie("ASP.NET_SessionId")
            expiredCookie.Expires = DateTime.Now.AddDays(-1)
            Response.Cookies.Add(expiredCookie)

        End If

    End Sub

    Protected Sub LoginButton_Click(sender As Object, e As EventArgs) Handles LoginButton.Click

        ' The server only emits this call; LogBackIn itself runs in the browser after the postback
        ' renders.
        Dim sScript As String = "LogBackIn();"
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "myJavaScript", sScript, True)

    End Sub

End Class
