@ModelType Feedback.INcard
<p>@Html.LabelFor(Function(m) m.FLname)<br />@Html.TextBoxFor(Function(m) m.FLname) @Html.ValidationMessageFor(Function(m) m.FLname)</p>
<p>@Html.LabelFor(Function(m) m.PersonalID)<br />@Html.TextBoxFor(Function(m) m.PersonalID) @Html.ValidationMessageFor(Function(m) m.PersonalID)</p>
<p>@Html.LabelFor(Function(m) m.Number)<br />@Html.TextBoxFor(Function(m) m.Number) @Html.ValidationMessageFor(Function(m) m.Number)</p>
<p>@Html.LabelFor(Function(m) m.Email)<br />@Html.TextBoxFor(Function(m) m.Email) @Html.ValidationMessageFor(Function(m) m.Email)</p>
