Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Security.Principal
Imports System.Security.Cryptography

'/**********************************************
'* Inputs: User 2FA Login page.
'* Outputs: If used properly, when a user has logged into the 2 Factor Authentication system, this class allows the authenticated user to enter the site.
'*          See documentation for full instructions. 
'*          
'*
'**********************************************/
Public MustInherit Class DRAMERIX_Login
    Inherits System.Web.UI.UserControl

    Protected WithEvents btnFailedReset As System.Web.UI.WebControls.ImageButton
    Protected WithEvents dramerix_btnLogin As System.Web.UI.WebControls.ImageButton
    REM get IP from Web.config
    Private IP As String = System.Configuration.ConfigurationSettings.AppSettings.Item("DRAMERIX_IP")
    REM get the url to the .asp that we post back to.
    Private url As String = System.Configuration.ConfigurationSettings.AppSettings.Item("DRAMERIX_Response_URL")
    REM Get the URL to send them to enter their username and password.
    Private urlRequest As String = System.Configuration.ConfigurationSettings.AppSettings.Item("DRAMERIX_Request_URL")
    REM get the mode of the control.
    Private mode As String = System.Configuration.ConfigurationSettings.AppSettings.Item("DRAMERIX_Mode").ToUpper

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '/**********************************************
        '* Inputs: Login Page
        '* Outputs: Tests to see if a user has logged in and sends the user to be validated, then tests to see if the validation passed.
        '*
        '*
        '**********************************************/
        REM When we hit the page, we want the buttons off 
        dramerix_btnLogin.Visible = False
        btnFailedReset.Visible = False
        REM reset the user to false.
        Session("DRAMERIX_User") = False

        REM test to see if the user is in a valid IP Address so we don't send them to login.
        Dim ips() As String = Split(IP, ",")
        Dim ipa As String

        For Each ipa In ips
            If Request.UserHostAddress = ipa Then
                Session("DRAMERIX_User") = True
            End If
        Next
        REM if we are in 2 factor mode then we want to set the DRAMERIX_User to true.
        If mode = "TWO_FACTOR" Then Session("DRAMERIX_User") = True

        REM if the user is trusted then we make it so, otherwise we send them to login...
        If Session("DRAMERIX_User") Then
            dramerix_btnLogin.Visible = True
            REM If the session("LoginCert") is empty then we are run down the chain 
            REM for this user..get the certificate and try to log the user in

            If Session("LoginCert") = "" Then
                Session("LoginCert") = Request.Form("Certificate")
            End If
            REM if the login cert is still empty then this user dies
            If Session("LoginCert") = "" Then
                Response.Redirect(urlRequest)
            End If
        End If


    End Sub

    Private Sub dramerix_btnLogin_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles dramerix_btnLogin.Click
        '/**********************************************
        '* Inputs: Login Page
        '* Outputs: pings our server with their posted Certificate and tries to get their Username / PW to send them to our online service.
        '*          Or just checks their validation state for your DB loggin.
        '*
        '**********************************************/
        Dim myCert As String = Session("LoginCert")
        REM Set the return from the website. "True,Client_ID, Username|Repo_User" (two factor) or "True, Client_ID"
        Dim myVal As String
        Dim myPost As New HttpPOST
        myVal = ""
        REM Sends out your User's Certificate for validation via the web, and receives the validation result
        myVal = myPost.SendPOST(url, "certificate=" + HttpUtility.UrlEncode(myCert))

        Dim ValArray() As String = Split(myVal, ",")
        If UBound(ValArray) = 2 Then
            If ValArray(0) = "TRUE" Then
                Session("Client") = ValArray(1)
                REM split the name and id into parts
                Dim nameId As String() = Split(ValArray(2), "|")
                If UBound(nameId) = 1 Then
                    Session("username") = nameId(0)
                    Session("password") = nameId(1)
                Else
                    DRAMERIX_Failed()
                End If
            Else
                DRAMERIX_Failed()
            End If
        ElseIf UBound(ValArray) = 1 Then
            If ValArray(0) = "TRUE" Then
                Session("Client") = ValArray(1)
            Else
                DRAMERIX_Failed()
            End If
        Else
            DRAMERIX_Failed()
        End If
    End Sub

    Private Sub DRAMERIX_Failed()
        '/**********************************************
        '* Inputs: None
        '* Outputs: Does everything needed for a failed login event.
        '*
        '**********************************************/

        dramerix_btnLogin.Visible = False
        btnFailedReset.Visible = True
        Session("username") = "Failed"
        Session("password") = "Failed"

    End Sub

    Private Sub btnFailedReset_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFailedReset.Click
        '/**********************************************
        '* Inputs: None
        '* Outputs: Resets if a cert was bad, send's back to the Login page
        '*          to cycle through them again.
        '*
        '**********************************************/

        Session("LoginCert") = ""
        Response.Redirect(urlRequest)

    End Sub

End Class
