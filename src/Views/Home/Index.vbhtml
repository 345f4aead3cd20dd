@ModelType System.Data.DataView
@Code
    Dim columns As List(Of DataColumn) = Model.Table.Columns.Cast(Of DataColumn).Where(Function(c) c.ColumnName <> "_fi").ToList()
    Dim token = Html.AntiForgeryToken()
End Code
<h2>ბარათები</h2>
<form method="get">
    <p><input name="dtdan" type="date" value="@ViewData("dtdan")" /> <input name="dtmde" type="date" value="@ViewData("dtmde")" /> <input name="txtfilter" value="@ViewData("filt")" /> <input type="submit" value="ძებნა" /></p>
</form>
<table border="1">
    <tr>
        @For Each c As DataColumn In columns
            @<th>@c.ColumnName</th>
        Next
        <th></th>
    </tr>
    @For Each r As DataRowView In Model
        @<tr>
            @For Each c As DataColumn In columns
                @<td>@r(c.ColumnName)</td>
            Next
            <td>@Html.ActionLink("რედაქტირება", "Cardedit", New With {.id = r("id")}) <form method="post" action="@Url.Action("Carddel", New With {.id = r("id")})">@token<input type="submit" value="წაშლა" /></form></td>
        </tr>
    Next
</table>
