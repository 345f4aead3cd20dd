Imports System.ComponentModel.DataAnnotations
Imports Feedback.My.Resources
Imports Xunit

Public Class PublicTests
    ''' <summary>
    ''' A fresh random phone for each registration keeps it apart from cards and codes that earlier
    ''' tests left in the database.
    ''' </summary>
    Shared ReadOnly Numbers As New Random()

    ' Posts the registration form for a new phone number (9 digits); its personal number is the phone and "00".
    Shared Function Register(c As HttpClient, ByRef phone As String) As HttpResponseMessage
        ' The upper bound is exclusive, so the phone runs from 100000000 to 999999998, always nine
        ' digits.
        phone = Numbers.Next(100000000, 999999999).ToString()
        Return Post(c, "/Home/Card", "FLname", "ნინო ბერიძე", "PersonalID", phone & "00", "Number", phone, "Email", "")
    End Function

    Shared Function Confirm(c As HttpClient, phone As String, code As String) As HttpResponseMessage
        Return Post(c, "/Home/Incardsms", "FLname", "ნინო ბერიძე", "PersonalID", phone & "00", "Number", phone, "smscode", code)
    End Function

    Shared Function Code(phone As String) As String
        ' Takes the newest type 0 message body sent to the phone, or Nothing when none was sent,
        ' as the refused registration below expects.
        Return MYmodul.EXECsqlscalar(String.Format("select top 1 smsbody from tblsms where smstype=0 and smsnumber='{0}' order by smsdate desc", phone))
    End Function

    <Fact>
    Sub RegistrationWritesACodeAndLandsOnTheCodePage()
        Dim c = Client(), phone As String = Nothing
        Dim r = Register(c, phone)
        ' The redirect is not followed, so its target is checked, and the page it points to must
        ' show the phone back in its form.
        Assert.StartsWith("/Home/Incardsms?", Location(r))
        Assert.Matches("^\d{5}$", Code(phone))
        Assert.Contains("value=""" & phone & """", Text(c.GetAsync(r.Headers.Location).Result))
    End Sub

    <Fact>
    Sub ATakenPersonalNumberIsRefused()
        ' The seeded card holds the personal number posted next, so the new registration must be
        ' refused before any code is written.
        MYmodul.EXECsql("insert into TBLcard (C_flname, C_personalid, C_phone) values ('დაკავებული', '99999999999', '000000000')")
        Dim page = Text(Post(Client(), "/Home/Card", "FLname", "ნინო ბერიძე", "PersonalID", "99999999999", "Number", "598765432"))
        Assert.Contains("მომხმარებელი მონიშნული პირადი ნომრით უკვე არსებობს", page)
        Assert.Null(Code("598765432"))
    End Sub

    <Fact>
    Sub AWrongCodeIsRefusedAndTheRightOneStoresTheCard()
        Dim c = Client(), phone As String = Nothing
        Register(c, phone)
        ' A wrong code keeps the visitor on the form with the resource message, while the stored
        ' code redirects to cardok and saves the caller's address.
        Assert.Contains(LANGresource.code_Incorrect, Text(Confirm(c, phone, "00000")))
        Assert.Equal("/Home/cardok", Location(Confirm(c, phone, Code(phone))))
        Assert.Equal("127.0.0.1", MYmodul.EXECsqlscalar(String.Format("select c_addip from TBLcard where c_phone='{0}'", phone)))
    End Sub

    <Fact>
    Sub FeedbackStoresEachAnswerWithItsQuestion()
        ' With fch=601-5 question 601 gets answer 5, and fnote, ph and qg fill questions 8, 9 and
        ' 101, giving a=5 b=ok c=599 d=x once sorted by question text.
        MYmodul.EXECsql("insert into tblfquestion (fnum, fquestion) values (601, 'a'), (8, 'b'), (9, 'c'), (101, 'd')")
        Dim bu = Guid.NewGuid().ToString("N")
        Assert.Equal("True", Text(Client().GetAsync("/Home/addfeedback?fch=601-5,&fnote=ok&ph=599&qg=x&bu=" & bu).Result))
        Dim rows = MYmodul.dataselect(String.Format("select fquestion, fanswer from tblfanswer where fdone=1 and bu='{0}' order by fquestion", bu)).Rows
        Assert.Equal("a=5 b=ok c=599 d=x", String.Join(" ", rows.Cast(Of DataRow).Select(Function(x) x(0) & "=" & x(1))))
        ' An fch value without the number-answer form makes the action answer False.
        Assert.Equal("False", Text(Client().GetAsync("/Home/addfeedback?fch=x&bu=" & bu).Result))
    End Sub

    <Fact>
    Sub CardValidationGivesTheResourceMessages()
        ' A missing name, a three-digit personal number, a phone with a letter and an address
        ' without @ each give one message, checked in this order.
        Dim card As New INcard With {.PersonalID = "123", .Number = "59912345a", .Email = "nino"}
        Dim results As New List(Of ValidationResult)
        Assert.False(Validator.TryValidateObject(card, New ValidationContext(card), results, True))
        Assert.Equal({ErrorResource.indicate_last__first_name, ErrorResource.indicate_personal_number, ErrorResource.Invalid_format, ErrorResource.Invalid_format}, results.Select(Function(x) x.ErrorMessage))
        card = New INcard With {.FLname = "ნინო ბერიძე", .PersonalID = "01001012345", .Number = "599123456", .Email = "nino@example.ge"}
        Assert.True(Validator.TryValidateObject(card, New ValidationContext(card), Nothing, True))
    End Sub
End Class
