Imports Xunit

''' <summary>
''' Generating, updating and cancelling e-way bills through the service stand-in.
''' </summary>
Public Class EwayBillTests
    ''' <summary>
    ''' A first start answered Ok, then the example invoice added with Yes to the e-way bill.
    ''' </summary>
    Private Shared ReadOnly AddInvoice As String() = {"1", "open 133", "set 8 1001", "set 29 INR 60000.00", "press 1", "1"}
    ''' <summary>
    ''' Reopens the invoice instead of adding it, with no first-start answer, so it needs a database
    ''' whose setup an earlier session already ran; the extra set 81 4 before load is the value with
    ''' which the form tests expect only Cancel to show.
    ''' </summary>
    Private Shared ReadOnly LoadInvoice As String() = {"open 133", "set 8 1001", "set 29 INR 60000.00", "set 81 4", "load"}

    <Fact>
    Public Sub Generate_OnYes_StoresTheServiceNumber()
        ' Success is checked as exactly twelve digits in U_WayBillNo together with an empty
        ' U_WBEMsg, so a generated bill must store the number and leave the message column blank.
        Using service As New Service
            Dim database = NewCompany(service.Port)
            Dim session = AddOn(database, AddInvoice)
            Assert.Contains("E-Waybill Generated Successfully", session.Output)
            Assert.Matches("^\d{12}$", Sql(database, "select U_WayBillNo from OINV"))
            Assert.Equal("", Sql(database, "select U_WBEMsg from OINV"))
        End Using
    End Sub

    <Fact>
    Public Sub Generate_RefusedGstin_StoresTheReasonAndNoNumber()
        Using service As New Service
            Dim database = NewCompany(service.Port)
            ' The service refuses a five-character GSTIN, and the test expects its reason stored
            ' in U_WBEMsg while U_WayBillNo stays empty.
            Sql(database, "update CRD1 set GSTRegnNo = '33ABC'")
            Dim session = AddOn(database, AddInvoice)
            Assert.Contains("There is a problem in E-Waybill Generation Due to service!!", session.Output)
            Assert.Equal("", Sql(database, "select U_WayBillNo from OINV"))
            Assert.Contains("The to GSTIN '33ABC' has not 15 characters", Sql(database, "select U_WBEMsg from OINV"))
        End Using
    End Sub

    <Fact>
    Public Sub Generate_LoginRefused_StoresTheServiceError()
        Using service As New Service
            Dim database = NewCompany(service.Port)
            ' Blanking the user name in the web-service setup row makes the login fail with HTTP
            ' 401, so the stored message is the text of the failed request rather than a reason
            ' sent by the service.
            Sql(database, "update [@JALBENEX_WEBSERSETUP] set U_EWUName = ''")
            AddOn(database, AddInvoice)
            Assert.Equal("", Sql(database, "select U_WayBillNo from OINV"))
            Assert.StartsWith("The remote server returned an error: (401)", Sql(database, "select U_WBEMsg from OINV"))
        End Using
    End Sub

    <Fact>
    Public Sub Update_AfterCompanyChange_StoresAndShowsTheStatus()
        Using service As New Service
            Dim database = NewCompany(service.Port)
            ' After the add, a company event and a reload come before EWAYU is pressed; the stored
            ' status must name the same bill number, and the output repeats it after the EwayBilU:
            ' prefix.
            Dim session = AddOn(database, AddInvoice.Concat({"company", "load", "press EWAYU"}).ToArray())
            Dim status = Sql(database, "select U_CStatus from OINV")
            Assert.StartsWith("Vehicle of e-way bill " & Sql(database, "select U_WayBillNo from OINV") & " changed", status)
            Assert.Contains("E-Waybill Updation Status:EwayBilU:" & status, session.Output)
        End Using
    End Sub

    <Fact>
    Public Sub Update_EmptyBillNumber_IsRefusedAndSendsNothing()
        Using service As New Service
            Dim database = NewCompany(service.Port)
            ' Same as AddInvoice without press 1 and its answer, so the form is loaded with no
            ' bill number before EWAYU is pressed.
            Dim session = AddOn(database, {"1", "open 133", "set 8 1001", "set 29 INR 60000.00", "load", "press EWAYU"})
            Assert.Contains("Already generated E-Waybill No is Empty", session.Output)
            ' Stop returns text in which the later test counts request paths, so an empty string
            ' means no request reached the service.
            Assert.Equal("", service.Stop())
            Assert.Equal("", Sql(database, "select U_CStatus from OINV"))
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_OnlyACancelledInvoice_StoresTheCancelStatus()
        Using service As New Service
            Dim database = NewCompany(service.Port)
            AddOn(database, AddInvoice)
            Dim session = AddOn(database, LoadInvoice.Concat({"press EWAYC"}).ToArray())
            ' The first press comes while the invoice is not cancelled and must leave U_CStatus
            ' empty.
            Assert.Equal("", Sql(database, "select U_CStatus from OINV"))

            ' Marking the invoice cancelled in the table is the only change between the two
            ' attempts.
            Sql(database, "update OINV set CANCELED = 'Y'")
            session = AddOn(database, LoadInvoice.Concat({"press EWAYC"}).ToArray())
            Assert.Equal("Cancelled", Sql(database, "select U_CStatus from OINV"))
            Assert.Contains("E-Waybill Cancel Status:EwayBilC:Cancelled", session.Output)
            ' Splitting on /cancel gives one more piece than there are matches, so exactly one
            ' cancel request came from the two presses.
            Assert.Equal(1, service.Stop().Split({"/cancel"}, StringSplitOptions.None).Length - 1)
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_TwoDaysOld_IsRefusedAndSendsNothing()
        Using service As New Service
            Dim database = NewCompany(service.Port)
            ' CreateDate is moved back two days with the SQLite date function, while the invoice
            ' is cancelled and already holds a twelve-digit number, so age is the only reason left
            ' to refuse.
            Sql(database, "update OINV set CreateDate = date('now', 'localtime', '-2 days'), CANCELED = 'Y', U_WayBillNo = '123456789012'")
            ' The leading 1 answers the first-start setup, because no earlier session ran on this
            ' database.
            Dim session = AddOn(database, {"1"}.Concat(LoadInvoice).Concat({"press EWAYC"}).ToArray())
            Assert.Contains("E-Waybill Cancellation Process possible Within 24 hours Only", session.Output)
            Assert.Equal("", service.Stop())
        End Using
    End Sub
End Class
