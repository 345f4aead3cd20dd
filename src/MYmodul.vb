' Runs SQL text against the database named by the "DefaultConnection" connection string and
' formats dates as Georgian text. Every data helper builds its own SqlConnection from
' GETconstring, so no connection or transaction is shared between calls. EXECsqlscalar and the two
' EXECsql overloads catch every exception, so callers see failure only as Nothing or -1.
' dataselect returns a DataTable, while dataselectadapter returns the SqlDataAdapter for later
' reuse. GETMYparam reads one value from tbls through EXECsqlscalar.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Web.SessionState
Imports System.Security.Cryptography

Public Module MYmodul

    ''' <summary>
    ''' If the config has no "DefaultConnection" entry, the lookup yields Nothing and reading
    ''' ConnectionString throws.
    ''' </summary>
    Function GETconstring() As String
        GETconstring = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultConnection").ConnectionString
    End Function

    Function GETMYparam(PARname As String) As String
        ' Single quotes in the name are doubled so it stays inside the quoted SQL literal. Returns
        ' Nothing when no row matches or the query fails.
        GETMYparam = CStr(EXECsqlscalar(String.Format("select top 1 parvalue from tbls where parname='{0}'", Replace(PARname, "'", "''")), True))
    End Function

    Public Function GETgeodate(sdate As Date, Optional NOyear As Boolean = False)
        ' Choose is 1-based, so month 3 picks the third name. DayOfWeek is 0 for Sunday, so adding
        ' 1 maps Sunday to the first weekday name.
        If Not NOyear Then
            GETgeodate = String.Format("{0} {1} {2} წ. {3}", sdate.Day, Choose(sdate.Month, "იანვარი", "თებერვალი", "მარტი", "აპრილი", "მაისი", "ივნისი", "ივლისი", "აგვისტო", "სექტემბერი", "ოქტომბერი", "ნოემბერი", "დეკემბერი"), sdate.Year, Choose(sdate.DayOfWeek + 1, "კვირა", "ორშაბათი", "სამშაბათი", "ოთხშაბათი", "ხუთშაბათი", "პარასკევი", "შაბათი", "კვირა"))
        Else
            GETgeodate = String.Format("{0} {1}", sdate.Day, Choose(sdate.Month, "იანვარი", "თებერვალი", "მარტი", "აპრილი", "მაისი", "ივნისი", "ივლისი", "აგვისტო", "სექტემბერი", "ოქტომბერი", "ნოემბერი", "დეკემბერი"))
        End If
    End Function

    Public Function EXECsqlscalar(sqlstring As String, Optional ERmsg As Boolean = True)
        Dim mycon As New SqlConnection
        Dim mysql As SqlCommand
        Dim conSTATE As ConnectionState
        ' A new SqlConnection is always Closed, so the connection string is always set here.
        If mycon.State = ConnectionState.Closed Then
            mycon.ConnectionString = GETconstring()
        End If
        mysql = New SqlCommand
        mysql.CommandType = CommandType.Text
        mysql.CommandText = sqlstring
        mysql.CommandTimeout = 120
        mysql.Connection = mycon
        ' Stays Nothing when the query fails, because the Catch below swallows the exception.
        EXECsqlscalar = Nothing
        conSTATE = mycon.State
        Try
            If mycon.State = ConnectionState.Closed Then
                mycon.Open()
            End If
            EXECsqlscalar = mysql.ExecuteScalar

        Catch ex As Exception
        Finally
            ' conSTATE was read before Open, so it is always Closed and every call closes, clears
            ' the pool for this connection string, and disposes.
            If conSTATE = ConnectionState.Closed Then
                mycon.Close()
                SqlConnection.ClearPool(mycon)
                mycon.Dispose()
            End If
        End Try
    End Function

    Public Function EXECsql(sqlstring As String, SQLPARAMarray() As SqlParameter, Optional ERRmsg As Boolean = True) As Integer
        Dim mycon As New SqlConnection
        Dim mysql As SqlCommand
        Dim conSTATE As ConnectionState
        Dim mytran As SqlTransaction = Nothing
        mycon.ConnectionString = GETconstring()

        mysql = New SqlCommand
        mysql.CommandType = CommandType.Text
        mysql.CommandText = sqlstring
        mysql.CommandTimeout = 180
        mysql.Connection = mycon
        EXECsql = -1
        conSTATE = mycon.State
        Try
            If mycon.State = ConnectionState.Closed Then
                mycon.Open()
            End If
            ' The statement runs in its own transaction, so a failing batch is rolled back as a
            ' whole.
            mytran = mycon.BeginTransaction
            mysql.Transaction = mytran
            If SQLPARAMarray IsNot Nothing Then
                For Each i In SQLPARAMarray
                    ' ADO.NET treats a parameter whose Value is Nothing as not supplied, so it is
                    ' turned into SQL NULL.
                    If i.Value Is Nothing Then
                        i.Value = DBNull.Value
                    End If
                Next
                ' A SqlParameter can belong to only one command's collection at a time, so the
                ' same array can't be attached to a second command while this one holds it.
                mysql.Parameters.AddRange(SQLPARAMarray)
            End If
            ' ExecuteNonQuery returns the affected row count. It also returns -1 for statements
            ' that report no count, so -1 does not always mean failure.
            EXECsql = mysql.ExecuteNonQuery
            mytran.Commit()
        Catch ex As Exception
            If ERRmsg Then
            End If
            If mytran IsNot Nothing Then
                mytran.Rollback()
            End If
        Finally
            If conSTATE = ConnectionState.Closed Then
                mycon.Close()
                SqlConnection.ClearPool(mycon)
                mycon.Dispose()
            End If
        End Try
    End Function

    Public Function EXECsql(sqlstring As String, Optional ERRmsg As Boolean = True) As Integer
        Dim mycon As New SqlConnection
        Dim mysql As SqlCommand
        Dim conSTATE As ConnectionState
        Dim mytran As SqlTransaction = Nothing
        mycon.ConnectionString = GETconstring()

        mysql = New SqlCommand
        mysql.CommandType = CommandType.Text
        mysql.CommandText = sqlstring
        mysql.CommandTimeout = 180
        mysql.Connection = mycon
        EXECsql = -1
        conSTATE = mycon.State
        Try
            If mycon.State = ConnectionState.Closed Then
                mycon.Open()
            End If
            mytran = mycon.BeginTransaction
            mysql.Transaction = mytran
            ' Same transaction and -1-on-failure handling as the parameterised overload, but with
            ' no parameters.
            EXECsql = mysql.ExecuteNonQuery
            mytran.Commit()
        Catch ex As Exception
            If ERRmsg Then
            End If
            If mytran IsNot Nothing Then
                mytran.Rollback()
            End If
        Finally
            If conSTATE = ConnectionState.Closed Then
                mycon.Close()
                SqlConnection.ClearPool(mycon)
                mycon.Dispose()
            End If
        End Try
    End Function

    Public Function dataselect(SELcommand As String, Optional UPdatecommand As String = "",
                               Optional Delcommand As String = "", Optional ERmsg As Boolean = True) As DataTable
        Dim sqltable As New DataTable
        Dim myadp As New SqlDataAdapter
        Try
            ' The 300-second timeout applies only to the select. The update and delete commands
            ' keep the default timeout.
            myadp.SelectCommand = New SqlCommand(SELcommand)
            myadp.SelectCommand.CommandTimeout = 300
            myadp.SelectCommand.Connection = New SqlConnection(GETconstring())

            myadp.UpdateCommand = New SqlCommand(UPdatecommand)
            myadp.UpdateCommand.Connection = New SqlConnection(GETconstring())

            myadp.DeleteCommand = New SqlCommand(Delcommand)
            myadp.DeleteCommand.Connection = New SqlConnection(GETconstring())

            ' Fill opens and closes the select connection itself. On error, the table is returned
            ' as filled so far, which may be empty.
            myadp.Fill(sqltable)
            dataselect = sqltable
        Catch ex As Exception
            dataselect = sqltable

        End Try
    End Function

    Public Function dataselectadapter(SELcommand As String, Optional UPdatecommand As String = "",
                               Optional Delcommand As String = "") As SqlDataAdapter
        Dim sqltable As New DataTable
        Dim myadp As New SqlDataAdapter
        Try
            myadp.SelectCommand = New SqlCommand(SELcommand)
            myadp.SelectCommand.Connection = New SqlConnection(GETconstring())

            myadp.UpdateCommand = New SqlCommand(UPdatecommand)
            myadp.UpdateCommand.Connection = New SqlConnection(GETconstring())

            myadp.DeleteCommand = New SqlCommand(Delcommand)
            myadp.DeleteCommand.Connection = New SqlConnection(GETconstring())

            ' The filled table is discarded, so the query runs again when the caller fills from
            ' the returned adapter. Nothing is returned if the query fails.
            myadp.Fill(sqltable)
            dataselectadapter = myadp
        Catch ex As Exception
            dataselectadapter = Nothing
        End Try
    End Function
End Module
