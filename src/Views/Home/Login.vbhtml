<h2>შესვლა</h2>
<p>@ViewData("ERR")</p>
<form method="post">
    <p>მომხმარებელი <input name="UserName" /> პაროლი <input name="Password" type="password" /> <input type="submit" value="შესვლა" /></p>
</form>
