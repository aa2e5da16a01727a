' Stand-in for the ERP client's UI API (SAPbouiCOM), which can't be had here: a typed-command client.
' Inside Application.Run it reads user actions from standard input, one a line, raises the events the
' real client would, and prints each message box and status bar text as a line on standard output.
' A message box with two or more buttons reads the next line as the number of the button pressed;
' end of input is the client shutting down. The commands are listed in the README.

Public Enum BoAppEventTypes
    aet_ShutDown
    aet_CompanyChanged
    aet_LanguageChanged
    aet_ServerTerminition
End Enum

Public Enum BoEventTypes
    et_ITEM_PRESSED
    et_KEY_DOWN
    et_LOST_FOCUS
    et_FORM_LOAD
    et_FORM_UNLOAD
    et_FORM_ACTIVATE
    et_FORM_DATA_ADD
    et_FORM_DATA_LOAD
End Enum

Public Enum BoMessageTime
    bmt_Short
    bmt_Medium
    bmt_Long
End Enum

Public Enum BoStatusBarMessageType
    smt_Error
    smt_Success
End Enum

Public Enum BoCreatableObjectType
    cot_MenuCreationParams
End Enum

Public Class SboGuiApi
    Private m_ConnectionString As String

    ''' <summary>
    ''' The connection string names the company database; no client answers for a missing one.
    ''' </summary>
    Public Sub Connect(ByVal ConnectionString As String)
        ' The argument is taken as the path of a company database file, and only its existence is
        ' checked. The real Connect takes the client's connection string and attaches to a running
        ' client.
        If Not IO.File.Exists(ConnectionString) Then Throw New InvalidOperationException("No client answers for " & ConnectionString)
        m_ConnectionString = ConnectionString
    End Sub

    Public Function GetApplication() As Application
        Return New Application(m_ConnectionString)
    End Function
End Class

Public Class Application
    Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As Global.SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event MenuEvent(ByRef pVal As Global.SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    Public Event AppEvent(ByVal EventType As BoAppEventTypes)
    Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Event StatusBarEvent(ByVal Text As String, ByVal MessageType As BoStatusBarMessageType)

    Public ReadOnly Property Company As Company
    Public ReadOnly Property StatusBar As StatusBar
    Public ReadOnly Property Menus As New Menus
    Public ReadOnly Property Forms As New Forms
    Public Property MetadataAutoRefresh As Boolean = True
    Private WithEvents m_Input As New System.Windows.Forms.Timer With {.Interval = 1, .Enabled = True}
    Private m_InputEnded As Boolean
    Private ReadOnly m_DatabaseFile As String

    Friend Sub New(ByVal ConnectionString As String)
        m_DatabaseFile = ConnectionString
        Company = New Company(ConnectionString)
        StatusBar = New StatusBar(Me)
        ' The Modules menu, under which add-ons put their own.
        Menus.Add("43520")
    End Sub

    ''' <summary>
    ''' DefaultBtn is ignored and no dialog appears. The text goes to standard output and a reply
    ''' line is read, whereas the real client shows a modal box and returns the number of the button
    ''' chosen.
    ''' </summary>
    Public Function MessageBox(ByVal Text As String, Optional ByVal DefaultBtn As Integer = 1, Optional ByVal Btn1Caption As String = "Ok", Optional ByVal Btn2Caption As String = "", Optional ByVal Btn3Caption As String = "") As Integer
        Console.WriteLine(Text)
        If {Btn1Caption, Btn2Caption, Btn3Caption}.Count(Function(c) c <> "") < 2 Then Return 1
        ' At the end of input no button is pressed.
        Return CInt(Val(ReadInput()))
    End Function

    Public Function CreateObject(ByVal ObjectType As BoCreatableObjectType) As Object
        Return New MenuCreationParams
    End Function

    Friend Sub ShowStatus(ByVal Text As String, ByVal MessageType As BoStatusBarMessageType)
        Console.WriteLine(Text)
        RaiseEvent StatusBarEvent(Text, MessageType)
    End Sub

    Private Function ReadInput() As String
        Dim line As String = If(m_InputEnded, Nothing, Console.ReadLine())
        m_InputEnded = line Is Nothing
        Return line
    End Function

    ''' <summary>
    ''' Runs inside the add-on's message loop: one user action a tick.
    ''' </summary>
    Private Sub m_Input_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Input.Tick
        m_Input.Stop()
        Dim line As String = ReadInput()
        If line Is Nothing Then
            RaiseEvent AppEvent(BoAppEventTypes.aet_ShutDown)
            Exit Sub
        End If
        Try
            Perform(line.Trim())
        Catch ex As Exception
            Console.WriteLine("Client: " & ex.Message)
        End Try
        m_Input.Start()
    End Sub

    Private Sub Perform(ByVal Line As String)
        Dim words As String() = Line.Split(New Char() {" "c}, 2)
        Dim arg As String = If(words.Length > 1, words(1).Trim(), "")
        Dim oForm As Form = Forms.ActiveForm
        Select Case words(0).ToLowerInvariant()
            Case "", "#"
            Case "shutdown"
                RaiseEvent AppEvent(BoAppEventTypes.aet_ShutDown)
            Case "company"
                RaiseEvent AppEvent(BoAppEventTypes.aet_CompanyChanged)
            Case "language"
                RaiseEvent AppEvent(BoAppEventTypes.aet_LanguageChanged)
            Case "terminate"
                RaiseEvent AppEvent(BoAppEventTypes.aet_ServerTerminition)
            Case "open"
                oForm = Forms.Open(arg)
                ItemEvents(oForm, BoEventTypes.et_FORM_LOAD)
                ItemEvents(oForm, BoEventTypes.et_FORM_ACTIVATE)
            Case "activate"
                ItemEvents(oForm, BoEventTypes.et_FORM_ACTIVATE)
            Case "set"
                ' set <item> <value>: an item of the active form or of its side form.
                Dim parts As String() = arg.Split(New Char() {" "c}, 2)
                If Not oForm.Items.Exists(parts(0)) Then oForm = Forms.Item(oForm.UDFFormUID)
                oForm.Items.Item(parts(0)).SetValue(If(parts.Length > 1, parts(1), ""))
            Case "cell"
                ' cell <matrix> <column> <row> <value>
                Dim parts As String() = arg.Split(New Char() {" "c}, 4)
                Dim oMatrix As Matrix = oForm.Items.Item(parts(0)).Specific
                oMatrix.Columns.Item(parts(1)).Cells.Item(CInt(parts(2))).Specific.Value = If(parts.Length > 3, parts(3), "")
            Case "mode"
                oForm.Mode = [Enum].Parse(GetType(BoFormMode), "fm_" & arg.ToUpperInvariant() & "_MODE")
            Case "load"
                ShowDocument(oForm)
                oForm.Mode = BoFormMode.fm_OK_MODE
                If FormDataEvents(oForm, BoEventTypes.et_FORM_DATA_LOAD, True) Then FormDataEvents(oForm, BoEventTypes.et_FORM_DATA_LOAD, False)
            Case "press"
                If Not RaiseItemEvent(oForm, BoEventTypes.et_ITEM_PRESSED, True, arg) Then Exit Sub
                If arg = "1" AndAlso oForm.Mode = BoFormMode.fm_ADD_MODE Then
                    ' The client adds the document; the add-on learns of it through the data events.
                    If Not FormDataEvents(oForm, BoEventTypes.et_FORM_DATA_ADD, True) Then Exit Sub
                    FormDataEvents(oForm, BoEventTypes.et_FORM_DATA_ADD, False)
                    StatusBar.SetText("Operation completed successfully", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
                End If
                RaiseItemEvent(oForm, BoEventTypes.et_ITEM_PRESSED, False, arg)
            Case "key"
                ItemEvents(oForm, BoEventTypes.et_KEY_DOWN, "", CInt(arg))
            Case "menu"
                Dim oEvent As New MenuEvent With {.MenuUID = arg, .BeforeAction = True}
                Dim bubble As Boolean = True
                RaiseEvent MenuEvent(oEvent, bubble)
                If Not bubble Then Exit Sub
                oEvent = New MenuEvent With {.MenuUID = arg}
                RaiseEvent MenuEvent(oEvent, bubble)
            Case "show"
                ' The client's screen: the active form's items.
                If oForm Is Nothing Then
                    Console.WriteLine("No form is open")
                    Exit Sub
                End If
                Console.WriteLine("Form " & oForm.UniqueID & " (" & oForm.Type & ", " & oForm.Mode.ToString() & ")")
                For Each oItem As Item In oForm.Items
                    Console.WriteLine("  " & oItem.UniqueID & ": " & oItem.Text & If(oItem.Visible, "", " (hidden)"))
                Next
            Case Else
                Console.WriteLine("Client: unknown command " & words(0))
        End Select
    End Sub

    ''' <summary>
    ''' Shows the stored document whose number is in item 8: the columns of its row in the form's
    ''' table fill the side form's items of the same name, such as U_WayBillNo.
    ''' </summary>
    Private Sub ShowDocument(ByVal oForm As Form)
        If oForm.Table = "" Then Exit Sub
        Using connection As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & m_DatabaseFile)
            connection.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand("select * from [" & oForm.Table & "] where DocNum = @p order by DocEntry desc limit 1", connection)
                cmd.Parameters.AddWithValue("@p", oForm.Items.Item("8").Specific.Value)
                Using reader = cmd.ExecuteReader()
                    If Not reader.Read() Then Exit Sub
                    Dim oSide As Form = Forms.Item(oForm.UDFFormUID)
                    For i As Integer = 0 To reader.FieldCount - 1
                        If oSide.Items.Exists(reader.GetName(i)) Then oSide.Items.Item(reader.GetName(i)).SetValue(If(reader.IsDBNull(i), "", CStr(reader.GetValue(i))))
                    Next
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Raises an item event before and, unless the add-on clears BubbleEvent, after.
    ''' </summary>
    Private Sub ItemEvents(ByVal oForm As Form, ByVal EventType As BoEventTypes, Optional ByVal ItemUID As String = "", Optional ByVal CharPressed As Integer = 0)
        If RaiseItemEvent(oForm, EventType, True, ItemUID, CharPressed) Then RaiseItemEvent(oForm, EventType, False, ItemUID, CharPressed)
    End Sub

    ''' <summary>
    ''' Raises one item event and returns BubbleEvent.
    ''' </summary>
    Private Function RaiseItemEvent(ByVal oForm As Form, ByVal EventType As BoEventTypes, ByVal BeforeAction As Boolean, Optional ByVal ItemUID As String = "", Optional ByVal CharPressed As Integer = 0) As Boolean
        Dim oEvent As New Global.SAPbouiCOM.ItemEvent With {.FormUID = oForm.UniqueID, .FormType = oForm.Type, .FormTypeCount = oForm.TypeCount, .ItemUID = ItemUID, .EventType = EventType, .BeforeAction = BeforeAction, .CharPressed = CharPressed}
        Dim bubble As Boolean = True
        RaiseEvent ItemEvent(oForm.UniqueID, oEvent, bubble)
        Return bubble
    End Function

    Private Function FormDataEvents(ByVal oForm As Form, ByVal EventType As BoEventTypes, ByVal BeforeAction As Boolean) As Boolean
        Dim oInfo As New BusinessObjectInfo With {.FormUID = oForm.UniqueID, .EventType = EventType, .BeforeAction = BeforeAction, .ActionSuccess = Not BeforeAction}
        Dim bubble As Boolean = True
        RaiseEvent FormDataEvent(oInfo, bubble)
        Return bubble
    End Function
End Class

Public Class Company
    Private ReadOnly m_DatabaseFile As String

    Friend Sub New(ByVal DatabaseFile As String)
        m_DatabaseFile = DatabaseFile
    End Sub

    Public Function GetDICompany() As SAPbobsCOM.Company
        Return New SAPbobsCOM.Company(m_DatabaseFile)
    End Function
End Class

Public Class ItemEvent
    Public Property FormUID As String
    Public Property FormType As String
    Public Property FormTypeCount As Integer
    Public Property ItemUID As String
    Public Property EventType As BoEventTypes
    Public Property BeforeAction As Boolean
    Public Property CharPressed As Integer

    Public ReadOnly Property Before_Action As Boolean
        Get
            Return BeforeAction
        End Get
    End Property
End Class

Public Class MenuEvent
    Public Property MenuUID As String
    Public Property BeforeAction As Boolean
End Class

Public Class BusinessObjectInfo
    Public Property FormUID As String
    Public Property EventType As BoEventTypes
    Public Property BeforeAction As Boolean
    Public Property ActionSuccess As Boolean
End Class

Public Class StatusBar
    Private ReadOnly m_Application As Application

    Friend Sub New(ByVal Application As Application)
        m_Application = Application
    End Sub

    ''' <summary>
    ''' Seconds is ignored here and the text is printed at once, whereas the real status bar keeps
    ''' the message shown for the time chosen.
    ''' </summary>
    Public Sub SetText(ByVal Text As String, ByVal Seconds As BoMessageTime, ByVal Type As BoStatusBarMessageType)
        m_Application.ShowStatus(Text, Type)
    End Sub

    ''' <summary>
    ''' Maximum and Stoppable are ignored and nothing is drawn, whereas the real client shows a bar
    ''' in the status bar that the user may stop when Stoppable is true.
    ''' </summary>
    Public Function CreateProgressBar(ByVal Text As String, ByVal Maximum As Integer, ByVal Stoppable As Boolean) As ProgressBar
        Return New ProgressBar With {.Text = Text}
    End Function
End Class

Public Class ProgressBar
    Public Property Value As Integer
    Public Property Text As String

    ''' <summary>
    ''' This is an empty body, whereas the real Stop removes the progress bar from the status bar.
    ''' </summary>
    Public Sub [Stop]()
    End Sub
End Class

Public Class Menus
    Private ReadOnly m_Items As New Dictionary(Of String, MenuItem)

    ''' <summary>
    ''' Throws for an absent menu, as the client does.
    ''' </summary>
    Public Function Item(ByVal Index As String) As MenuItem
        If Not m_Items.ContainsKey(Index) Then Throw New ArgumentException("Menu " & Index & " not found")
        Return m_Items(Index)
    End Function

    Friend Sub Add(ByVal UniqueID As String)
        m_Items.Add(UniqueID, New MenuItem)
    End Sub
End Class

Public Class MenuItem
    Public ReadOnly Property SubMenus As New Menus
End Class

Public Class MenuCreationParams
End Class
