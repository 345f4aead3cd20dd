<!DOCTYPE html>
<html lang="ka">
<head>
    <meta charset="utf-8" />
    <title>Feedback</title>
</head>
<body>
    <p>@Html.ActionLink("რეგისტრაცია", "Card", "Home") | @Html.ActionLink("ბარათები", "Index", "Home") | @Html.ActionLink("ჩვენ შესახებ", "About", "Home")</p>
    @RenderBody()
</body>
</html>
