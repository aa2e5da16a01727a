Imports Xunit

''' <summary>
''' The AR invoice form as the client drives it: its buttons, ESC, the add prompt and event routing.
''' </summary>
Public Class FormTests

    ''' <summary>
    ''' A company whose setup has run, so that a start asks nothing.
    ''' </summary>
    Private Function SetUpCompany() As String
        ' The session that answers 1 runs the first-start setup, so later sessions on this
        ' database begin at their first command.
        Dim database = NewCompany()
        AddOn(database, "1")
        Return database
    End Function

    ''' <summary>
    ''' The screens that the session's show lines printed, in order.
    ''' </summary>
    Private Function Screens(ParamArray Lines As String()) As String()
        Dim session = AddOn(SetUpCompany(), Lines)
        ' The session must have ended before its output is read.
        Assert.True(session.Exited)
        ' Each show prints a block that starts with Form F_, so splitting on that marker and
        ' skipping the text before the first one gives one element per show, in order.
        Return session.Output.Split({"Form F_"}, StringSplitOptions.None).Skip(1).ToArray()
    End Function

    <Fact>
    Public Sub Open_AddsBothButtonsHidden()
        ' Single fails unless exactly one screen was printed.
        Dim screen = Screens("open 133", "show").Single()
        Assert.Contains("EWAYU: Update EWB (hidden)", screen)
        Assert.Contains("EWAYC: Cancel EWB (hidden)", screen)
    End Sub

    <Fact>
    Public Sub Visibility_FollowsTotalAndSeries_OnLoadAndActivate()
        ' Three screens in order: after load with 81 set to 4, then after 81 is changed to 1 and
        ' activate, then after load at 40000, so both load and activate must recompute button
        ' visibility.
        Dim shown = Screens("open 133", "set 29 INR 60000.00", "set 81 4", "load", "show",
                            "set 81 1", "activate", "show",
                            "set 29 INR 40000.00", "load", "show")
        ' Matching the label followed by a line feed tells a visible button from one marked
        ' (hidden).
        Assert.Contains("EWAYC: Cancel EWB" & vbLf, shown(0))
        Assert.Contains("EWAYU: Update EWB (hidden)", shown(0))
        Assert.Contains("EWAYU: Update EWB" & vbLf, shown(1))
        Assert.Contains("EWAYC: Cancel EWB (hidden)", shown(1))
        Assert.Contains("EWAYU: Update EWB (hidden)", shown(2))
        Assert.Contains("EWAYC: Cancel EWB (hidden)", shown(2))
    End Sub

    <Fact>
    Public Sub Esc_AsksAndClosesOnOkOnly()
        ' Answering 2 to the first ESC prompt keeps the form, shown as Form F_1, and answering 1
        ' to the second closes it, so the last show reports no open form.
        Dim session = AddOn(SetUpCompany(), "open 133", "key 27", "2", "show", "key 27", "1", "show")
        Assert.Equal(2, session.Output.Split({"Do You Want Close This Form?"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("Form F_1", session.Output)
        Assert.EndsWith("No form is open", session.Output.Trim())
    End Sub

    <Fact>
    Public Sub Add_AsksFrom50000_AndNoCancelsTheAdd()
        Const question = "Do You Want To Continue For E-Way Bill Generation,Continue"
        ' At 60000 the add asks the question, and answering 2 stops the add, so no success message
        ' appears.
        Dim session = AddOn(SetUpCompany(), "open 133", "set 29 INR 60000.00", "press 1", "2")
        Assert.Contains(question, session.Output)
        Assert.DoesNotContain("Operation completed successfully", session.Output)

        ' The first add at 40000 skips the question, and the test expects the second add at 60000
        ' after the cell command to skip it too, with both adds reporting success.
        session = AddOn(SetUpCompany(), "open 133", "set 29 INR 40000.00", "press 1",
                        "set 29 INR 60000.00", "cell 38 43 1 13", "press 1")
        Assert.DoesNotContain(question, session.Output)
        Assert.Equal(2, session.Output.Split({"Operation completed successfully"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub Shutdown_WithTheInvoiceOpen_Exits()
        ' Input ends while the invoice is open with U_WayBillNo set, and the session must still
        ' exit.
        Dim session = AddOn(SetUpCompany(), "open 133", "set U_WayBillNo 1")
        Assert.True(session.Exited)
    End Sub

    <Fact>
    Public Sub MenuAndDataEvents_ReachTheActiveForm()
        ' After mode ok, a second open gives form 3 with Update shown; ESC with OK closes it, form
        ' 1 then shows Update hidden, and menu 1282 must not raise an exception.
        Dim session = AddOn(SetUpCompany(), "open 133", "set 29 INR 60000.00", "mode ok",
                            "open 133", "set 29 INR 60000.00", "load", "show",
                            "key 27", "1", "show", "menu 1282")
        Dim shown = session.Output.Split({"Form F_"}, StringSplitOptions.None)
        ' The number after Form F_ tells which form received the show.
        Assert.StartsWith("3 ", shown(1))
        Assert.Contains("EWAYU: Update EWB" & vbLf, shown(1))
        Assert.StartsWith("1 ", shown(2))
        Assert.Contains("EWAYU: Update EWB (hidden)", shown(2))
        Assert.DoesNotContain("Exception", session.Output)
        Assert.True(session.Exited)
    End Sub
End Class
