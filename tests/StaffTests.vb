Imports Feedback.My.Resources
Imports Xunit

Public Class StaffTests

    Shared Function SignIn() As HttpClient
        Dim c = Client()
        ' The handler's cookie container keeps the sign-in cookie, so later requests on this
        ' client count as signed in.
        Post(c, "/Home/Login", "UserName", "staff", "Password", "staff")
        Return c
    End Function

    Shared Function NewCard(name As String, Optional added As String = Nothing) As Guid
        Dim id = Guid.NewGuid()
        ' With no date given, coalesce stamps the card with the current time, which makes it one
        ' of the recent cards.
        MYmodul.EXECsql("insert into TBLcard (id, C_flname, C_personalid, C_phone, C_addip, C_adddate) values (@id, @name, '12345678901', '599000000', '127.0.0.1', coalesce(@added, getdate()))", {New SqlParameter("@id", id), New SqlParameter("@name", name), New SqlParameter("@added", added)})
        Return id
    End Function

    <Fact>
    Sub SignInRefusesAWrongPasswordAndGoesOnWhereItWasHeaded()
        Dim c = Client()
        ' An anonymous request for a staff page is sent to the login form with its own path
        ' escaped in ReturnUrl.
        Dim login = Location(c.GetAsync("/Home/Cardedit/x").Result)
        Assert.Equal("/Home/Login?ReturnUrl=%2fHome%2fCardedit%2fx", login)
        Assert.Contains("პაროლი არასწორია", Text(Post(c, login, "UserName", "staff", "Password", "wrong")))
        ' After a wrong password, the right one returns to the ReturnUrl, and a login without one
        ' lands on the root.
        Assert.Equal("/Home/Cardedit/x", Location(Post(c, login, "UserName", "staff", "Password", "staff")))
        Assert.Equal("/", Location(Post(Client(), "/Home/Login", "UserName", "staff", "Password", "staff")))
    End Sub

    <Fact>
    Sub TheListFiltersByTextAndDateRange()
        Dim tag = Guid.NewGuid().ToString("N")
        NewCard(tag & " ახალი")
        ' Dated 2001-01-10, this card falls inside the range queried below but is left out of the
        ' list filtered only by text.
        NewCard(tag & " ძველი", "2001-01-10")
        NewCard("სხვა")
        Dim c = SignIn()
        Dim recent = Text(c.GetAsync("/Home/Index?txtfilter=" & tag).Result)
        Assert.Contains(tag & " ახალი", recent)
        Assert.DoesNotContain("ძველი", recent)
        Assert.DoesNotContain("სხვა", recent)
        Dim old = Text(c.GetAsync("/Home/Index?dtdan=2001-01-01&dtmde=2001-02-01").Result)
        Assert.Contains(tag & " ძველი", old)
        Assert.DoesNotContain("ახალი", old)
        ' Without signing in, the list sends the visitor to the public card form.
        Assert.Equal("/Home/Card", Location(Client().GetAsync("/Home/Index").Result))
    End Sub

    <Fact>
    Sub AnEditIsSavedAndAnInvalidOneRefused()
        Dim id = NewCard("რედაქტირება")
        Dim c = SignIn()
        Assert.Contains("599000000", Text(c.GetAsync("/Home/Cardedit/" & id.ToString()).Result))
        Dim save = Function(phone As String) Post(c, "/Home/Cardedit", "id", id.ToString(), "FLname", "რედაქტირება", "PersonalID", "12345678901", "Number", phone, "Confirmed", "true")
        ' A two-digit phone is refused with the phone message, while a valid one is saved together
        ' with the confirmed flag and redirects to the root.
        Assert.Contains(ErrorResource.indicate_phone, Text(save("12")))
        Assert.Equal("/", Location(save("577111222")))
        Dim row = MYmodul.dataselect(String.Format("select c_phone, c_confirmed from TBLcard where id='{0}'", id)).Rows(0)
        Assert.Equal("577111222", row(0))
        Assert.Equal(True, row(1))
    End Sub

    <Fact>
    Sub ADeleteTakesTheListsPostedFormAndNotALink()
        Dim id = NewCard("წასაშლელი")
        Dim url = "/Home/Carddel/" & id.ToString()
        Dim count = Function() MYmodul.EXECsqlscalar(String.Format("select count(*) from TBLcard where id='{0}'", id))
        Dim c = SignIn()
        ' Neither a plain GET nor a POST without the antiforgery token may delete, which the count
        ' of 1 confirms.
        c.GetAsync(url).Wait()
        Post(c, url)
        Assert.Equal(1, count())
        ' The token is taken from the hidden input that directly follows this card's delete form
        ' action in the list page, and posting it deletes the card.
        Dim token = System.Text.RegularExpressions.Regex.Match(Text(c.GetAsync("/Home/Index").Result), url & """><input name=""__RequestVerificationToken"" type=""hidden"" value=""([^""]+)").Groups(1).Value
        Assert.Equal("/", Location(Post(c, url, "__RequestVerificationToken", token)))
        Assert.Equal(0, count())
    End Sub
End Class
