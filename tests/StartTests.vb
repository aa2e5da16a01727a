Imports Xunit

''' <summary>
''' Start, first-start setup and the client's app events.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Start_WithoutConnectionString_Ends()
        ' With no database given, the session must end before any setup prompt appears.
        Dim session = AddOn(Nothing, "1")
        Assert.True(session.Exited)
        Assert.DoesNotContain("To create Tables", session.Output)
    End Sub

    <Fact>
    Public Sub FirstStart_Ok_CreatesSetupOnce()
        Dim database = NewCompany()
        Dim session = AddOn(database, "1")
        Assert.True(session.Exited)
        ' Each setup stage prints its own message, ending with the request to restart.
        For Each message In {"Tables are Added", "Fields Are Added", "Udo's are added", "Restart SAP Business One"}
            Assert.Contains(message, session.Output)
        Next
        Assert.Equal("U_NCLProj U_NCLSqlV U_NCLIstd U_NCLLoc U_NclPVer", Sql(database, "select group_concat(name, ' ') from pragma_table_info('@JALBENEX_INTCONFIG') where name like 'U_%'"))
        ' One config row is expected, with U_NCLIstd holding today's date as yyyyMMdd, and the two
        ' selected values come back joined by a pipe.
        Assert.Equal("1|" & Now.ToString("yyyyMMdd"), Sql(database, "select count(*), max(U_NCLIstd) from [@JALBENEX_INTCONFIG]"))

        ' A second start with no input must print nothing, because the stored row suppresses every
        ' prompt.
        session = AddOn(database)
        Assert.True(session.Exited)
        Assert.Equal("", session.Output.Trim())
    End Sub

    <Fact>
    Public Sub FirstStart_Cancel_CreatesNothing()
        Dim database = NewCompany()
        Dim session = AddOn(database, "2")
        Assert.True(session.Exited)
        Assert.Contains("To create Tables and UDO's press OK Button", session.Output)
        Assert.DoesNotContain("Exception", session.Output)
        Assert.Equal("", Sql(database, "select name from sqlite_master where name = '@JALBENEX_INTCONFIG'"))
    End Sub

    <Fact>
    Public Sub FieldsWithoutRow_AsksAgain_AndOffersRestartOnCancel()
        Dim database = NewCompany()
        AddOn(database, "1")
        ' Deleting the row while the tables and fields remain makes the next start prompt again;
        ' the capital C in Create sets this prompt apart from the first-start text.
        Sql(database, "delete from [@JALBENEX_INTCONFIG]")
        Dim session = AddOn(database, "2")
        Assert.Contains("To Create Tables and UDO's press OK Button", session.Output)
        Assert.Contains("Restart SAP Business One", session.Output)
        Assert.Equal("0", Sql(database, "select count(*) from [@JALBENEX_INTCONFIG]"))

        ' Answering 1 this time must add the single row without an exception, even though the
        ' tables and fields already exist.
        session = AddOn(database, "1")
        Assert.DoesNotContain("Exception", session.Output)
        Assert.Equal("1", Sql(database, "select count(*) from [@JALBENEX_INTCONFIG]"))
    End Sub

    <Fact>
    Public Sub EndOfInput_EndsAfterClientEvents()
        Dim database = NewCompany()
        AddOn(database, "1")
        ' With setup done, the client's language and company events print nothing, and the session
        ' still ends when input runs out.
        Dim session = AddOn(database, "language", "company")
        Assert.True(session.Exited)
        Assert.Equal("", session.Output.Trim())
    End Sub
End Class
