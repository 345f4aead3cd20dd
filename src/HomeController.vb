Imports System.Data.SqlClient
Imports System.Web.Routing

Public Class HomeController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Signed-in users get the card list filtered by an inclusive date range and an optional
    ''' substring on _fi. An omitted date arrives as DateTime.MinValue (the #12:00:00 AM# literal),
    ''' so a call with no arguments covers one month before now through one day after now. Anonymous
    ''' visitors are sent to the public Card form instead.
    ''' </summary>
    Function Index(Optional ByVal dtdan As DateTime = #12:00:00 AM#, Optional ByVal dtmde As DateTime = #12:00:00 AM#, Optional txtfilter As String = Nothing) As ActionResult

        If User.Identity.IsAuthenticated = True Then

            If dtdan.Date = Date.MinValue Then dtdan = DateAdd(DateInterval.Month, -1, Now)
            If dtmde.Date = Date.MinValue Then dtmde = DateAdd(DateInterval.Day, 1, Now)

            If txtfilter Is Nothing Then txtfilter = ""

            ' The dates go back to the view as yyyy-MM-dd so it can refill its filter inputs with
            ' the same values the query used.
            ViewData("dtdan") = dtdan.ToString("yyyy-MM-dd")
            ViewData("dtmde") = dtmde.ToString("yyyy-MM-dd")
            ViewData("filt") = txtfilter
            ' BETWEEN includes both bounds, and both are formatted as yyyy-MM-dd before being
            ' placed in the condition.
            Dim Condition As String = String.Format(" [მოთხოვნის თარიღი] between '{0}' and '{1}' ", dtdan.ToString("yyyy-MM-dd"), dtmde.ToString("yyyy-MM-dd"))

            ' Single quotes are doubled so that a filter such as a'b becomes like N'%a''b%' inside
            ' the literal. An empty filter adds no condition.
            If txtfilter <> "" Then Condition = Condition & String.Format(" and _fi like N'%{0}%'", txtfilter.Replace("'", "''"))

            ' Rows come back newest first by the same date column the range filters on.
            Dim DTview As DataView = MYmodul.dataselect(String.Format("select * from vi_card where {0} order by [მოთხოვნის თარიღი] desc", Condition), "", "", True).DefaultView
            Return View(DTview)
        Else
            Return RedirectToAction("Card")
        End If


    End Function

    <HttpPost>
    <ValidateAntiForgeryToken>
    <System.Web.Mvc.Authorize>
    Function Carddel(ByVal id As String)
        Try
            Dim MySqlParameter(0) As SqlParameter
            MySqlParameter(0) = New SqlParameter("@id", id)
            MYmodul.EXECsql("delete from tblcard where id=@id", MySqlParameter, True)
            Return RedirectToAction("Index")
        Catch ex As Exception
            Return RedirectToAction("Index")
        End Try
    End Function

    <System.Web.Mvc.Authorize>
    Function Cardedit(ByVal id As String)
        Try
            Dim DTcard As DataView = MYmodul.dataselect(String.Format("select * from tblcard where id='{0}'", Replace(id, "'", "''")), "", "", True).DefaultView

            If DTcard.Count > 0 Then
                Dim MyCard As New INcard
                MyCard.id = DTcard(0)("id")
                MyCard.adddate = DTcard(0)("c_adddate")
                MyCard.ip = DTcard(0)("c_addip")
                MyCard.FLname = DTcard(0)("c_flname").ToString
                MyCard.Number = DTcard(0)("c_phone").ToString
                MyCard.PersonalID = DTcard(0)("c_personalid").ToString

                ' c_email and c_confirmed may be NULL. The email then stays Nothing, and Confirmed
                ' falls back to False so the checkbox still has a value.
                If Not DTcard(0)("c_email") Is DBNull.Value Then
                    MyCard.Email = DTcard(0)("c_email")
                End If
                If Not DTcard(0)("c_confirmed") Is DBNull.Value Then
                    MyCard.Confirmed = DTcard(0)("c_confirmed")
                Else
                    MyCard.Confirmed = False
                End If

                Return View(MyCard)
            Else
                Return RedirectToAction("Index")
            End If

        Catch ex As Exception
            Return RedirectToAction("Index")
        End Try
    End Function

    <HttpPost>
    <System.Web.Mvc.Authorize>
    Function Cardedit(ByVal Mcard As INcard)
        Try

            If ModelState.IsValid Then

                Dim MySqlParameter(5) As SqlParameter
                MySqlParameter(0) = New SqlParameter("@id", Mcard.id)
                MySqlParameter(1) = New SqlParameter("@C_flname", Mcard.FLname)
                MySqlParameter(2) = New SqlParameter("@C_personalid", Mcard.PersonalID)
                MySqlParameter(3) = New SqlParameter("@C_phone", Mcard.Number)
                MySqlParameter(4) = New SqlParameter("@C_email", Mcard.Email)
                ' ADO.NET does not send a parameter whose value is Nothing as SQL NULL, so a blank
                ' email is replaced with DBNull to clear the column.
                If Mcard.Email Is Nothing Then MySqlParameter(4).Value = DBNull.Value
                MySqlParameter(5) = New SqlParameter("@C_confirmed", Mcard.Confirmed)


                Dim CommandText As String = "UPDATE [dbo].[TBLcard]  SET [C_flname] = @C_flname ,C_personalid = @C_personalid ,C_phone = @C_phone ,C_email = @C_email ,C_confirmed = @C_confirmed  WHERE id=@id"

                ' The result of EXECsql is compared with 0 as a count of affected rows. A result
                ' of 0 means no card had that id.
                If MYmodul.EXECsql(CommandText, MySqlParameter, True) > 0 Then
                    Return RedirectToAction("Index")
                Else
                    Return View(Mcard)
                End If

            Else
                Return View(Mcard)
            End If

        Catch ex As Exception
            Return View(Mcard)
        End Try
    End Function

    ''' <summary>
    ''' Second step of sign-up, reached by the redirect from Card(POST), which passes the card
    ''' fields as route values. Without a phone number the flow restarts at Card.
    ''' </summary>
    Function Incardsms(ByVal Req As INcard)
        If Req.Number Is Nothing Then
            Return RedirectToAction("card")
        Else
            Dim Mcard As New INcardsms With {.Email = Req.Email, .FLname = Req.FLname, .Number = Req.Number, .PersonalID = Req.PersonalID}
            Return View(Mcard)
        End If

    End Function

    <HttpPost>
    Function Incardsms(ByVal Mcard As INcardsms)

        Try

            If Mcard.Number Is Nothing Then
                Return RedirectToAction("Card")
            End If

            If ModelState.IsValid Then

                ' Only type-0 rows are considered, which are the rows Card(POST) writes. They are
                ' ordered newest first so that a resent code takes over. Convert.ToString turns a
                ' missing result into an empty string, and String.Equals compares
                ' case-sensitively.
                If String.Equals(Mcard.smscode, Convert.ToString(MYmodul.EXECsqlscalar(String.Format("select smsbody from tblsms where smstype=0 and smsnumber='{0}' order by smsdate desc", Mcard.Number.Replace("'", "''")), True))) Then

                    Dim CommandText As String = "INSERT INTO [dbo].[TBLcard] ([C_flname] ,[C_personalid] ,[C_phone] ,[C_email] ,[C_addip])
     VALUES (@C_flname ,@C_personalid ,@C_phone ,@C_email ,@C_addip)"
                    Dim MySqlParameter(4) As SqlParameter
                    MySqlParameter(0) = New SqlParameter("@C_flname", Mcard.FLname)
                    MySqlParameter(1) = New SqlParameter("@C_personalid", Mcard.PersonalID.Trim)
                    MySqlParameter(2) = New SqlParameter("@C_phone", Mcard.Number.Trim)
                    ' Email defaults to DBNull and is trimmed only when supplied. A missing
                    ' PersonalID makes Trim throw, which ends in the catch below.
                    MySqlParameter(3) = New SqlParameter("@C_email", DBNull.Value)
                    If Mcard.Email IsNot Nothing Then MySqlParameter(3).Value = Mcard.Email.Trim
                    MySqlParameter(4) = New SqlParameter("@C_addip", Request.UserHostAddress.ToString)

                    If MYmodul.EXECsql(CommandText, MySqlParameter, True) > 0 Then
                        Return RedirectToAction("cardok")
                    Else
                        Return View(Mcard)
                    End If
                Else
                    ViewData("ERR") = My.Resources.LANGresource.code_Incorrect
                    Return View(Mcard)
                End If


            Else
                Return View(Mcard)
            End If

        Catch ex As Exception
            ViewData("ERR") = ex.Message
            Return View(Mcard)
        End Try
    End Function

    ''' <summary>
    ''' Public entry form. The id is passed to the view through ViewData("BU"), and the new card
    ''' starts unconfirmed.
    ''' </summary>
    Function Card(Optional id As String = "")

        Dim MYcard As New INcard
        MYcard.Confirmed = False

        ViewData("BU") = id
        Return View(MYcard)
    End Function

    Function Cardok()
        Return View()
    End Function

    ''' <summary>
    ''' Records one feedback submission as rows in tblfanswer. The fch argument is a comma-separated
    ''' list of number-answer items.
    ''' </summary>
    Public Function addfeedback(fch As String, fnote As String, bu As String, ph As String, qg As String) As Boolean
        Try
            Dim CommandText As String = ""
            ' One GUID is shared by every row of this submission so that the final update can flag
            ' them together.
            Dim mgid As Guid = Guid.NewGuid
            Dim MySqlParameter() As SqlParameter


            ' For example, "3-5,4-2," gives two rows: the question text for fnum 3 with answer
            ' "5", and for fnum 4 with answer "2". The trailing empty item is skipped. An item
            ' with no dash or a non-numeric prefix throws, and the method returns False.
            For Each chx As String In fch.Split(",")

                If chx <> "" Then
                    CommandText = "insert into tblfanswer ([fgroupguid] ,[fquestion] ,[fanswer] ,[fip], [bu]) values (@fgroupguid ,@fquestion ,@fanswer ,@fip, @bu)"
                    ReDim MySqlParameter(4)
                    MySqlParameter(0) = New SqlParameter("@fgroupguid", mgid)
                    MySqlParameter(1) = New SqlParameter("@fquestion", MYmodul.EXECsqlscalar(String.Format("select top 1 fquestion from tblfquestion where fnum={0}", CInt(chx.Split("-")(0))), True))
                    MySqlParameter(2) = New SqlParameter("@fanswer", chx.Split("-")(1))
                    MySqlParameter(3) = New SqlParameter("@fip", Request.UserHostAddress.ToString)
                    MySqlParameter(4) = New SqlParameter("@bu", bu)
                    MYmodul.EXECsql(CommandText, MySqlParameter, True)

                End If
            Next

            ' fnote, ph and qg each add one row under the fixed question numbers 8, 9 and 101. In
            ' VB, Nothing compares equal to "", so missing values are skipped.
            If fnote <> "" Then
                CommandText = "insert into tblfanswer ([fgroupguid] ,[fquestion] ,[fanswer] ,[fip],[bu]) values (@fgroupguid ,@fquestion ,@fanswer ,@fip,@bu)"
                ReDim MySqlParameter(4)
                MySqlParameter(0) = New SqlParameter("@fgroupguid", mgid)
                MySqlParameter(1) = New SqlParameter("@fquestion", MYmodul.EXECsqlscalar(String.Format("select top 1 fquestion from tblfquestion where fnum={0}", 8), True))
                MySqlParameter(2) = New SqlParameter("@fanswer", fnote)
                MySqlParameter(3) = New SqlParameter("@fip", Request.UserHostAddress.ToString)
                MySqlParameter(4) = New SqlParameter("@bu", bu)
                MYmodul.EXECsql(CommandText, MySqlParameter, True)
            End If


            If ph <> "" Then
                CommandText = "insert into tblfanswer ([fgroupguid] ,[fquestion] ,[fanswer] ,[fip],[bu]) values (@fgroupguid ,@fquestion ,@fanswer ,@fip,@bu)"
                ReDim MySqlParameter(4)
                MySqlParameter(0) = New SqlParameter("@fgroupguid", mgid)
                MySqlParameter(1) = New SqlParameter("@fquestion", MYmodul.EXECsqlscalar(String.Format("select top 1 fquestion from tblfquestion where fnum={0}", 9), True))
                MySqlParameter(2) = New SqlParameter("@fanswer", ph)
                MySqlParameter(3) = New SqlParameter("@fip", Request.UserHostAddress.ToString)
                MySqlParameter(4) = New SqlParameter("@bu", bu)
                MYmodul.EXECsql(CommandText, MySqlParameter, True)
            End If


            If qg <> "" Then
                CommandText = "insert into tblfanswer ([fgroupguid] ,[fquestion] ,[fanswer] ,[fip],[bu]) values (@fgroupguid ,@fquestion ,@fanswer ,@fip,@bu)"
                ReDim MySqlParameter(4)
                MySqlParameter(0) = New SqlParameter("@fgroupguid", mgid)
                MySqlParameter(1) = New SqlParameter("@fquestion", MYmodul.EXECsqlscalar(String.Format("select top 1 fquestion from tblfquestion where fnum={0}", 101), True))
                MySqlParameter(2) = New SqlParameter("@fanswer", qg)
                MySqlParameter(3) = New SqlParameter("@fip", Request.UserHostAddress.ToString)
                MySqlParameter(4) = New SqlParameter("@bu", bu)
                MYmodul.EXECsql(CommandText, MySqlParameter, True)
            End If


            ' Rows are flagged fdone only after every insert has succeeded. If an insert throws,
            ' rows already written stay unflagged and False is returned. True requires at least
            ' one row to have been written.
            If MYmodul.EXECsql(String.Format("update tblfanswer set fdone=1 where fgroupguid='{0}'", mgid.ToString), True) > 0 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Return False
        End Try
    End Function

    <HttpPost>
    Function Card(ByVal Mcard As INcard)
        If ModelState.IsValid Then

            ' Values are trimmed before the duplicate check, matching the trimmed values that
            ' Incardsms later inserts.
            If MYmodul.EXECsqlscalar(String.Format("select count(*) from tblcard where c_personalid='{0}'", Mcard.PersonalID.Trim.Replace("'", "''")), True) > 0 Then
                ViewData("ERR") = "მომხმარებელი მონიშნული პირადი ნომრით უკვე არსებობს"
                Return View(Mcard)
            End If

            If MYmodul.EXECsqlscalar(String.Format("select count(*) from tblcard where c_phone='{0}'", Mcard.Number.Trim.Replace("'", "''")), True) > 0 Then
                ViewData("ERR") = "მომხმარებელი მონიშნული ტელეფონის ნომრით უკვე არსებობს"
                Return View(Mcard)
            End If


            Dim RNDM As New System.Security.Cryptography.RNGCryptoServiceProvider
            Dim RNDbytes(3) As Byte
            ' Fills four bytes from the cryptographic random generator.
            RNDM.GetBytes(RNDbytes)

            Dim CommandText As String = "INSERT INTO [dbo].[TBLsms] ([smsnumber] ,[smsbody], smstype) VALUES (@smsnumber ,@smsbody,0)"
            Dim MySqlParameter(1) As SqlParameter
            MySqlParameter(0) = New SqlParameter("@smsnumber", Mcard.Number)
            ' UInt32 mod 89999 gives 0 to 89998, so the code falls between 10000 and 99998 and
            ' always has five digits. For example, 123456 mod 89999 = 33457, which gives 43457.
            MySqlParameter(1) = New SqlParameter("@smsbody", 10000 + CInt(BitConverter.ToUInt32(RNDbytes, 0) Mod 89999UI))

            If MYmodul.EXECsql(CommandText, MySqlParameter, True) > 0 Then
                ' RouteValueDictionary(Mcard) copies the card's public properties into route
                ' values, which Incardsms(GET) binds back into an INcard.
                Return RedirectToAction("Incardsms", New RouteValueDictionary(Mcard))
            Else
                Return View(Mcard)
            End If

        Else
            Return View(Mcard)
        End If

    End Function
    Function About() As ActionResult

        Return View()
    End Function

    ''' <summary>
    ''' With no user name the empty form is shown. FormsAuthentication.Authenticate checks the
    ''' credentials configured for forms authentication, and a match sets a non-persistent cookie.
    ''' </summary>
    Function Login(Optional UserName As String = Nothing, Optional Password As String = Nothing)
        If UserName IsNot Nothing Then
            If FormsAuthentication.Authenticate(UserName, Password) Then
                FormsAuthentication.SetAuthCookie(UserName, False)
                ' Goes to ReturnUrl through GetRedirectUrl when the request carries one, otherwise
                ' to the configured default URL.
                Return Redirect(If(Request("ReturnUrl") Is Nothing, FormsAuthentication.DefaultUrl, FormsAuthentication.GetRedirectUrl(UserName, False)))
            End If
            ViewData("ERR") = "მომხმარებლის სახელი ან პაროლი არასწორია"
        End If
        Return View()
    End Function

End Class
