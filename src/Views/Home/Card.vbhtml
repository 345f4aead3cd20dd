@ModelType Feedback.INcard
<h2>რეგისტრაცია</h2>
<p>@ViewData("ERR")</p>
@Using Html.BeginForm()
    @Html.Partial("_Fields")
    @<input type="submit" value="გაგზავნა" />
End Using
