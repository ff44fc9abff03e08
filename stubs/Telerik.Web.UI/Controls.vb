' Stand-in for the Telerik UI for ASP.NET AJAX controls, which no registry serves: plain ASP.NET controls
' with only the members that the page and its markup use.

Public Class RadScriptManager
    Inherits ScriptManager
End Class

Public Class RadAjaxManager
    Inherits Control
End Class

Public Class RadCodeBlock
    Inherits Control
End Class

' Its controls post back the whole page.
Public Class RadAjaxPanel
    Inherits Panel
End Class

Public Enum SearchBoxFilter
    StartsWith
    Contains
End Enum

' A text input whose suggestions are the DataTextField texts of the DataSource's rows; picking one calls
' the OnClientSearch handler with args.get_text(), get_value() and get_dataItem() (the DataKeyNames fields).
Public Class RadSearchBox
    Inherits WebControl

    Public Property DataSource As Object
    Public Property DataTextField As String
    Public Property DataValueField As String
    <ComponentModel.TypeConverter(GetType(StringArrayConverter))>
    Public Property DataKeyNames As String() = {}
    Public Property Filter As SearchBoxFilter
    Public Property OnClientSearch As String

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        Dim Script = "var o=[...this.list.options].find(o=>o.value==this.value);if(o)window['" & OnClientSearch & "'](this,{get_text:()=>o.value,get_value:()=>o.dataset.value,get_dataItem:()=>JSON.parse(o.dataset.keys)})"
        writer.Write("<input id=""{0}"" list=""{0}_list"" oninput=""{1}"" /><datalist id=""{0}_list"">", ClientID, HttpUtility.HtmlAttributeEncode(Script))
        Dim Serializer As New Script.Serialization.JavaScriptSerializer
        For Each Item In CType(DataSource, ComponentModel.IListSource).GetList()
            Dim Keys As New Dictionary(Of String, Object)
            For Each Name In DataKeyNames
                Keys(Name) = DataBinder.Eval(Item, Name)
            Next
            writer.Write("<option value=""{0}"" data-value=""{1}"" data-keys=""{2}""></option>", HttpUtility.HtmlAttributeEncode(DataBinder.Eval(Item, DataTextField)), DataBinder.Eval(Item, DataValueField), HttpUtility.HtmlAttributeEncode(Serializer.Serialize(Keys)))
        Next
        writer.Write("</datalist>")
    End Sub

End Class
