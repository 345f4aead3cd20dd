@ModelType Feedback.INcard
<h2>ბარათის რედაქტირება</h2>
@Using Html.BeginForm()
    @Html.HiddenFor(Function(m) m.id)
    @Html.Partial("_Fields")
    @<p>@Html.CheckBoxFor(Function(m) m.Confirmed) @Html.LabelFor(Function(m) m.Confirmed) <input type="submit" value="შენახვა" /></p>
End Using
