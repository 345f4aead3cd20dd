@ModelType Feedback.INcardsms
<h2>SMS კოდი</h2>
<p>@ViewData("ERR")</p>
@Using Html.BeginForm("Incardsms", "Home")
    @Html.HiddenFor(Function(m) m.FLname)
    @Html.HiddenFor(Function(m) m.PersonalID)
    @Html.HiddenFor(Function(m) m.Number)
    @Html.HiddenFor(Function(m) m.Email)
    @<p>კოდი <input name="smscode" autocomplete="off" /> <input type="submit" value="დადასტურება" /></p>
End Using
