' Stand-in for the sign-in service, which is not part of this code: given a user's ID (UserID, in the
' query string or the form), it puts that user's row of the Users table into the session as the page reads it.
Partial Public Class SignIn
    Inherits System.Web.UI.Page

    Protected Message As System.Web.UI.WebControls.Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Request("UserID") = "" Then Return
        Dim Users = Passwordstate.Database.Query("SELECT UserID, FirstName, Surname, SiteID FROM Users WHERE UserID = @p0", Request("UserID"))
        If Users.Rows.Count = 0 Then
            Message.Text = "No user has that ID: nobody is signed in."
            Return
        End If
        For Each Column As System.Data.DataColumn In Users.Columns
            Session(Column.ColumnName) = Users.Rows(0)(Column).ToString()
        Next
        If Request.QueryString("ReturnUrl") <> "" Then Response.Redirect(Request.QueryString("ReturnUrl"))
        Message.Text = "Signed in."
    End Sub

End Class
