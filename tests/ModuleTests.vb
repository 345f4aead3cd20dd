Imports Xunit

Public Class ModuleTests

    <Fact>
    Sub GeodateWritesTheGeorgianDate()
        ' Both dates carry the year and a weekday, the 14th and 13th differing only in day and
        ' weekday, while passing True gives just day and month.
        Assert.Equal("14 დეკემბერი 2026 წ. ორშაბათი", MYmodul.GETgeodate(#12/14/2026#))
        Assert.Equal("13 დეკემბერი 2026 წ. კვირა", MYmodul.GETgeodate(#12/13/2026#))
        Assert.Equal("1 მარტი", MYmodul.GETgeodate(#3/1/2026#, True))
    End Sub

    <Fact>
    Sub ExecsqlWritesParametersAndRollsBackAFailure()
        Dim id = Guid.NewGuid()
        ' EXECsql is expected to return the affected row count, 1 for one insert, with the
        ' Georgian name passing through the parameter unchanged.
        Assert.Equal(1, MYmodul.EXECsql("insert into TBLcard (id, C_flname, C_confirmed) values (@id, @n, @c)", {New SqlParameter("@id", id), New SqlParameter("@n", "მოდული"), New SqlParameter("@c", True)}))
        ' The view is read by its Georgian column headings, and the request date must come back as
        ' a Date although the insert never set it.
        Dim row = MYmodul.dataselect(String.Format("select * from vi_card where id='{0}'", id)).Rows(0)
        Assert.Equal(id, row("id"))
        Assert.Equal("მოდული", row("გვარი, სახელი"))
        Assert.Equal(True, row("დადასტურებული"))
        Assert.IsType(Of Date)(row("მოთხოვნის თარიღი"))
        ' The second insert is expected to fail, so EXECsql gives -1 and the delete before it must
        ' be undone, which the count of 1 below checks.
        Assert.Equal(-1, MYmodul.EXECsql(String.Format("delete from TBLcard where id='{0}'; insert into tbls (parname) values (null)", id)))
        Assert.Equal(1, MYmodul.EXECsqlscalar(String.Format("select count(*) from TBLcard where id='{0}'", id)))
    End Sub

    <Fact>
    Sub ReadsAnswerTheRowsOrTheirFailureValues()
        Assert.Equal(1, MYmodul.EXECsql("insert into tblfquestion (fnum, fquestion) values (@f, @q)", {New SqlParameter("@f", 500), New SqlParameter("@q", "კითხვა")}))
        Assert.Equal("კითხვა", MYmodul.EXECsqlscalar("select top 1 fquestion from tblfquestion where fnum=500"))
        ' A missing table gives Nothing from EXECsqlscalar and dataselectadapter and an empty
        ' table from dataselect, rather than an exception.
        Assert.Null(MYmodul.EXECsqlscalar("select fquestion from nowhere"))
        Assert.Equal(500, MYmodul.dataselect("select fnum from tblfquestion where fnum=500").Rows(0)(0))
        Assert.Equal(0, MYmodul.dataselect("select fnum from nowhere").Rows.Count)
        Assert.Equal(1, MYmodul.dataselectadapter("select * from tblfquestion where fnum=500").Fill(New DataTable))
        Assert.Null(MYmodul.dataselectadapter("select fnum from nowhere"))
    End Sub

    <Fact>
    Sub GetmyparamReadsTblsAlsoForANameWithAQuote()
        ' The quote is doubled only inside this literal, and GETMYparam receives the raw name, so
        ' it has to cope with the quote itself.
        MYmodul.EXECsql("insert into tbls (parname, parvalue) values ('it''s', 'მნიშვნელობა')")
        Assert.Equal("მნიშვნელობა", MYmodul.GETMYparam("it's"))
    End Sub
End Class
