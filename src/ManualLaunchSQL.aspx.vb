#Region "Imports statements"
Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Configuration
Imports Telerik.Web.UI

Imports Passwordstate.Security
#End Region

Partial Class remotesessionlauncher_manuallaunchsql
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

	''' <summary>
	''' The search box is rebound on every request, postbacks included, because this line sits
	''' outside the IsPostBack check; its entries come from the credentials query for the session's
	''' UserID and SiteID.
	''' </summary>
	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

		RadSearchBox1.DataSource = Passwordstate.Password.QueryPasswordsforRemoteSessionCredentials(Session("UserID"), "", Session("SiteID"))

		RadSearchBox1.Filter = SearchBoxFilter.Contains
		RadSearchBox1.DataTextField = "TreePathTitleUserNameDescription"
		RadSearchBox1.DataValueField = "PasswordID"

		' The session check, styling, description text and API key lookup run only on the first
		' load, and the controls keep their values across postbacks.
		If Page.IsPostBack = False Then

			Passwordstate.Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

			litHead.Text = System.Environment.NewLine & Passwordstate.Common.ReturnCSSStyling()

			' HostName comes from the query string and is placed inside markup next to a strong
			' tag, so it is HTML-encoded first.
			DescriptionLabal.Text = "Please search, or manually supply credentials below to initiated a Remote Session connection to Host <strong>'" & HttpUtility.HtmlEncode(Request.QueryString("HostName")) & "'</strong>."
			RadSearchBox1.Focus()

			' The key is kept in a control's Text so that LaunchButton_Click can read it on
			' postback and encrypt the command arguments with it.
			RemoteSessionAPIKey.Text = Passwordstate.Authenticate.QueryUsersRemoteSessionAPIKey(HttpContext.Current.Session("UserID"))
			' With no API key, the manual credential fields are hidden and the button is disabled,
			' loses its client click handler and gets the disabled style.
			If RemoteSessionAPIKey.Text = "" Then
				DescriptionLabal.Text = "Before you can use the Remote Session Launcher, you need to go to your Preferences page and create an API Key, and also install the Passwordstate Remote Session Launcher utility."
				ManualCredentials.Visible = False
				LaunchButton.Enabled = False
				LaunchButton.OnClientClick = Nothing
				LaunchButton.CssClass = "stLink2_Disabled"
			End If

		End If


	End Sub

	Protected Sub LaunchButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LaunchButton.Click

		Dim PasswordID As String = Me.PasswordID.Text
		Dim Top As String
		Dim ParameterDetails As String = ""
		Dim CommandLineArgs As String = ""
		Dim CredentialsDescription As String = ""
		Dim HostID As String, HostName As String, Title As String, UserName As String, ConnectionType As String, PortNumber As String, ConnectionParameters As String
		Dim Width As String, Height As String, Left As String, Script As String
		Dim AuditDescription As String
		Dim Password As String
		Dim AuthenticationType As String, ADDomainNetBiosName As String
		Dim PasswordListID As String

		HostID = Request.QueryString("HostID")
		HostName = Request.QueryString("HostName")
		Title = Request.QueryString("Title")
		UserName = Me.UserName.Text
		ConnectionType = Request.QueryString("RemoteConnectionType")
		PortNumber = Request.QueryString("RemoteConnectionPortNumber")
		ConnectionParameters = Request.QueryString("RemoteConnectionParameters")
		Width = Request.QueryString("width")
		Height = Request.QueryString("height")
		Top = Request.QueryString("top")
		Left = Request.QueryString("left")

		' if we are trying to launch a remote session, but no credentials have been entered, use SSO
		If (PasswordID = "0" Or PasswordID = "") And (Me.UserName.Text = "" Or Me.Password.Text = "") Then
			' Host "db1", port "1433" and empty parameters give "SQL~db1~1433~~SQL Server~~~",
			' leaving the user name and password fields empty.
			CommandLineArgs = "SQL~" & HostName & "~" & PortNumber & "~" & ConnectionParameters & "~SQL Server~~~"
		ElseIf PasswordID = "0" Or PasswordID = "" Then

			' if we are using a Manual password, check if were using AD credentials, or SQL credentials
			AuthenticationType = "SQL Server"
			' "CORP\jsmith" or "jsmith@corp" count as Active Directory, while "sa" stays SQL
			' Server.
			If UserName.Contains("\") Or UserName.Contains("@") Then AuthenticationType = "Active Directory"
			CommandLineArgs = "SQL~" & HostName & "~" & PortNumber & "~" & ConnectionParameters & "~" & AuthenticationType & "~~" & UserName & "~" & Me.Password.Text

		Else

			' need to get password from DB before doing anything
			Password = ""
			ADDomainNetBiosName = ""
			PasswordListID = Me.PasswordListID.Text
			Dim PasswordTable As DataTable
			' The query takes the list ID first and the password ID second.
			Dim arrParams(1) As String
			arrParams(0) = PasswordListID
			arrParams(1) = PasswordID
			PasswordTable = Passwordstate.Password.QueryPassword(arrParams)
			' If several rows come back, the last one wins. If none come back, Password and
			' ADDomainNetBiosName stay empty, UserName keeps the typed value, and authentication
			' falls to SQL Server.
			For Each dr As DataRow In PasswordTable.Rows
				Password = dr.Item("Password").ToString
				UserName = dr.Item("UserName").ToString
				ADDomainNetBiosName = dr.Item("ADDomainNetBIOS").ToString
				' ADDomainNetBIOS "CORP" and UserName "svc" give "CORP\svc".
				If ADDomainNetBiosName <> "" Then UserName = ADDomainNetBiosName & "\" & dr.Item("UserName").ToString
			Next
			PasswordTable.Dispose()

			' if we are using a password from the DB, check if were using AD credentials, or SQL credentials
			AuthenticationType = "SQL Server"
			If ADDomainNetBiosName <> "" Then AuthenticationType = "Active Directory"
			CommandLineArgs = "SQL~" & HostName & "~" & PortNumber & "~" & ConnectionParameters & "~" & AuthenticationType & "~~" & UserName & "~" & Password

		End If

		' The URL holds three colon-separated parts: the arguments encrypted with the user's API
		' key, the session UserID encrypted with a fixed key, and the encoded base URL.
		ParameterDetails = "psrsl://" & Passwordstate.Crypto.XOREncryption(RemoteSessionAPIKey.Text, CommandLineArgs) & ":" & Passwordstate.Crypto.XOREncryption("9119", HttpContext.Current.Session("UserID")) & ":" & Passwordstate.Common.GetEncodedBaseURL()

		' Each value is JavaScript-string-encoded because it is inserted inside a single-quoted
		' literal.
		Script = "openConnection('" & HttpUtility.JavaScriptStringEncode(ParameterDetails) & "','" & HttpUtility.JavaScriptStringEncode(Width) & "','" & HttpUtility.JavaScriptStringEncode(Height) & "','" & HttpUtility.JavaScriptStringEncode(Top) & "','" & HttpUtility.JavaScriptStringEncode(Left) & "');"
		AuditDescription = ""
		CredentialsDescription = ""

		If Title <> "" Then
			AuditDescription = HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") initiated a Remote Session connection to Host '" & HostName & "' (" & Title & ") "
		Else
			AuditDescription = HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") initiated a Remote Session connection to Host '" & HostName & "' "
		End If

		' This test repeats the one at the first branch so the audit text matches the path taken.
		' A stored-password launch also falls to Else and reports UserName, which by then holds
		' the database user name with any domain prefix.
		If (PasswordID = "0" Or PasswordID = "") And (Me.UserName.Text = "" Or Me.Password.Text = "") Then
			CredentialsDescription = "using currently logged in Active Directory account credentials."
		Else
			CredentialsDescription = "using the manual credentials of '" & UserName & "'."
		End If

		AuditDescription = AuditDescription & CredentialsDescription
		' The audit entry is written on every click, before the client script runs, whether or not
		' the launch succeeds.
		Passwordstate.Audit.AddHostAuditing("Remote Session Connection", AuditDescription, 0, 0, HostID)

		' The script runs when the page reloads after this postback, and the key "OpenWindow"
		' identifies the registration.
		ScriptManager.RegisterStartupScript(Me, Me.GetType, "OpenWindow", Script, True)

	End Sub

End Class
