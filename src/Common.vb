Namespace Passwordstate

    Public Class Common

        ' Sends a browser whose session holds no user to the sign-in address of Web.config, to come back to Path.
        Public Shared Sub QuerySessionStatus(Path As String)
            If HttpContext.Current.Session("UserID") = "" Then HttpContext.Current.Response.Redirect(ConfigurationManager.AppSettings("SignInURL") & "?ReturnUrl=" & HttpUtility.UrlEncode(Path))
        End Sub

        ' The head's link to the site's stylesheet.
        Public Shared Function ReturnCSSStyling() As String
            Return "<link rel=""stylesheet"" type=""text/css"" href=""" & VirtualPathUtility.ToAbsolute("~/Styles.css") & """ />"
        End Function

        ' The site's base address as this request reached it, URL-encoded so that it holds no ':'.
        Public Shared Function GetEncodedBaseURL() As String
            Dim Request = HttpContext.Current.Request
            Return HttpUtility.UrlEncode(Request.Url.GetLeftPart(UriPartial.Authority) & VirtualPathUtility.AppendTrailingSlash(Request.ApplicationPath))
        End Function

    End Class

    Public Class Crypto

        ' XORs the text's UTF-8 bytes with the key's in turn, as hexadecimal (two digits a byte) so that it is safe in a link.
        Public Shared Function XOREncryption(Key As String, Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Dim KeyBytes = Encoding.UTF8.GetBytes(Key), Bytes = Encoding.UTF8.GetBytes(Text)
            For i = 0 To Bytes.Length - 1
                Bytes(i) = Bytes(i) Xor KeyBytes(i Mod KeyBytes.Length)
            Next
            Return BitConverter.ToString(Bytes).Replace("-", "")
        End Function

    End Class

End Namespace
