' Main add-on class. When the base class supplies both the client application and the company
' connection, it runs a first-start setup that creates user tables, fields and UDOs, writes a row
' into @JALBENEX_INTCONFIG, adds menus and offers to restart the client. After that it routes
' client events. App events handle company changes, server stops and shutdown. Item, menu and
' form-data events go to entries of the inherited col_SBOFormsOpened whose UniqueID matches. Item
' and menu events first pass a guard that keeps a form named in mst_FormUIDModal in front. Form
' type 133 gets its own load and activate handling.
Imports System.Data.SqlClient
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Integration_AddonBase
Imports System.IO
Imports System.Runtime.InteropServices

Public Class Integration_Modules
    Inherits Integration_AddonBase.SBO_AddOn

    ''' <summary>
    ''' Holds the button index returned by the last SBO MessageBox; 1 is the first button.
    ''' </summary>
    Public result As Integer
    Public Exngform As SAPbouiCOM.Form
    Public ExngMtx As SAPbouiCOM.Matrix
    Public day As DateTime
    Public swriter As StreamWriter
    Public D As Integer
    Public V0 As SAPbouiCOM.EditText
    Public V1 As SAPbouiCOM.EditText
    Public V2 As SAPbouiCOM.EditText
    Public V3 As SAPbouiCOM.EditText


    ''' <summary>
    ''' pbo_RunApplication is set ByRef so the caller learns whether to keep running. It is False
    ''' when the base constructor left either the application or the company object as Nothing, and
    ''' initialize runs only when it is True.
    ''' </summary>
    Public Sub New(ByVal StartUpPath As String, ByVal AddonName As String, ByRef pbo_RunApplication As Boolean)
        MyBase.New(StartUpPath, AddonName)
        If IsNothing(Me.SBO_Application) Or IsNothing(Me.SBO_Company) Then
            pbo_RunApplication = False
        Else
            pbo_RunApplication = True
            initialize()
        End If
    End Sub

    Public Sub initialize()


        Dim Datestring As String = "10/03/2017"
        Dim Vdate As DateTime = DateTime.Parse(Datestring, System.Globalization.CultureInfo.CreateSpecificCulture("en-CA"))
        Dim oRecordSet As SAPbobsCOM.Recordset = Nothing

        Try
            'Check wethere exists or not
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            ' The metadata object is used only to probe whether the config table's field exists.
            oUserFieldsMD = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            ' GetByKey returns False when field 0 of @JALBENEX_INTCONFIG is not registered, which
            ' is taken to mean setup has not run yet.
            If Not (oUserFieldsMD.GetByKey("@JALBENEX_INTCONFIG", 0)) Then

                ' MessageBox returns the 1-based index of the pressed button, so 1 means Ok and
                ' anything else skips setup.
                result = SBO_Application.MessageBox("To create Tables and UDO's press OK Button", 1, "Ok", "Cancel")

                If result = 1 Then

                    ' StartFlg = 1 marks that setup ran, which makes the restart prompt appear at
                    ' the end of initialize.
                    StartFlg = 1
                    ' Released and set to Nothing before the metadata creation steps, so the
                    ' release after the If block skips it.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
                    oUserFieldsMD = Nothing

                    ' Tables are created first, then fields, then UDOs, because fields and UDOs
                    ' are built on the user tables. Auto refresh is off during each Create; if a
                    ' Create throws, the catch block turns it back on.
                    Dim oCTables As Cfrm_DataInt_CreateTables = New Cfrm_DataInt_CreateTables(Me)
                    SBO_Application.MetadataAutoRefresh = False
                    oCTables.Create()
                    SBO_Application.MetadataAutoRefresh = True

                    Dim oCField As Cfrm_DataInt_CreateFields = New Cfrm_DataInt_CreateFields(Me)
                    SBO_Application.MetadataAutoRefresh = False
                    oCField.Create()
                    SBO_Application.MetadataAutoRefresh = True

                    Dim oCUDOS As Cfrm_DataInt_CreateUDOS = New Cfrm_DataInt_CreateUDOS(Me)
                    SBO_Application.MetadataAutoRefresh = False
                    oCUDOS.Create()
                    SBO_Application.MetadataAutoRefresh = True


                    'Version
                    oRecordSet = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' Casts the SQL Server @@version text to 40 characters and keeps it from
                    ' character 28 onward. The result is stored as the version in the config row.
                    oRecordSet.DoQuery("select substring(cast(@@version as varchar(40)),28,LEN(cast(@@version as varchar(40))))")
                    Dim ver As String = oRecordSet.Fields.Item(0).Value
                    Dim Appcode As String = "ROLIntegration"
                    ' Writes the single config row. Today's date goes in as yyyyMMdd text, and the
                    ' app code here is "ROLIntegration", while the other branch writes
                    ' "Integration".
                    oRecordSet.DoQuery("insert into [dbo].[@JALBENEX_INTCONFIG] values(1,1, '" & Appcode & "','" & ver & "', '" & convertBoneDateFormat11(Now.Date) & "'," & 0 & " ," & 0 & " ) ")
                End If
            Else
                'for Checking and Old Data
                oRecordSet = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The config field exists but the table may hold no rows, which is taken as an
                ' unfinished setup, so setup runs again.
                oRecordSet.DoQuery("select count(*) from [dbo].[@JALBENEX_INTCONFIG]")
                If oRecordSet.Fields.Item(0).Value = 0 Then

                    ' In this branch StartFlg is set before the prompt, so the restart prompt
                    ' follows even when Cancel is pressed.
                    StartFlg = 1
                    result = SBO_Application.MessageBox("To Create Tables and UDO's press OK Button", 1, "Ok", "Cancel")

                    If result = 1 Then

                        ' The counting recordset is released here and fetched again after the UDOs
                        ' are created.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)

                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
                        oUserFieldsMD = Nothing

                        Dim oCTables As Cfrm_DataInt_CreateTables = New Cfrm_DataInt_CreateTables(Me)
                        SBO_Application.MetadataAutoRefresh = False
                        oCTables.Create()
                        SBO_Application.MetadataAutoRefresh = True

                        Dim oCField As Cfrm_DataInt_CreateFields = New Cfrm_DataInt_CreateFields(Me)
                        SBO_Application.MetadataAutoRefresh = False
                        oCField.Create()
                        SBO_Application.MetadataAutoRefresh = True

                        Dim oCUDOS As Cfrm_DataInt_CreateUDOS = New Cfrm_DataInt_CreateUDOS(Me)
                        SBO_Application.MetadataAutoRefresh = False
                        oCUDOS.Create()
                        SBO_Application.MetadataAutoRefresh = True
                        'Version
                        oRecordSet = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oRecordSet.DoQuery("select substring(cast(@@version as varchar(40)),28,LEN(cast(@@version as varchar(40))))")
                        Dim ver As String = oRecordSet.Fields.Item(0).Value
                        Dim Appcode As String = "Integration"
                        oRecordSet.DoQuery("insert into [dbo].[@JALBENEX_INTCONFIG] values(1,1, '" & Appcode & "','" & ver & "', '" & convertBoneDateFormat11(Now.Date) & "'," & 0 & " ," & 0 & " ) ")
                    End If
                End If
            End If

            ' oUserFieldsMD is Nothing once released before setup, and oRecordSet when no query ran
            ' (Cancel on a first start).
            If Not IsNothing(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)

            If Not IsNothing(oRecordSet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)

            ' Runs on every start, whether or not setup ran.
            AddMenuItems()

            If StartFlg = 1 Then
                result = SBO_Application.MessageBox("Restart SAP Business One ", 1, "Restart", "")
                If result = 1 Then
                    ' A new client is launched only if a process whose name starts with "SAP
                    ' Business One" was found and killed. The executable is named without a path.
                    If FindAndKillProcess("SAP Business One") Then
                        Dim P As New Process
                        P.StartInfo.FileName = "SAP Business One.exe"
                        P.Start()
                    End If
                End If
            Else
            End If
            ' Reset so a later call to initialize starts without the restart prompt unless setup
            ' runs again.
            StartFlg = 0


        Catch ex As Exception
            ' Restores auto refresh in case the exception came from inside one of the Create
            ' steps.
            SBO_Application.MetadataAutoRefresh = True
            SBO_Application.MessageBox(ex.ToString, 1, "Ok", "")
        End Try


    End Sub

    ''' <summary>
    ''' Returns at once if the menu "Jalbenex_Integration_Roots" already exists. Menus.Item throws
    ''' for an unknown id, and the empty inner catch turns that into "not found". Otherwise it
    ''' prepares creation params and the submenus of menu 43520.
    ''' </summary>
    Public Sub AddMenuItems()
        Try
            Dim oMenus As SAPbouiCOM.Menus
            Dim oMenuItem As SAPbouiCOM.MenuItem
            Dim oCreationPackage As SAPbouiCOM.MenuCreationParams

            Try
                oMenuItem = SBO_Application.Menus.Item("Jalbenex_Integration_Roots")
                Exit Sub

            Catch ex As Exception

            End Try

            oCreationPackage = SBO_Application.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)

            oMenuItem = SBO_Application.Menus.Item("43520")
            oMenus = oMenuItem.SubMenus

        Catch ex As Exception
            ' Errors are reported both on the status bar and in a message box, so menu failures do
            ' not stop the add-on.
            m_SBO_Application.StatusBar.SetText("Failed to add new custom Menu", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            m_SBO_Application.MessageBox(ex.ToString, 1, "Ok", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a yyyyMMdd string. Month and day are padded to two digits, so month 3 becomes "03",
    ''' while the year is written as is. A four-digit year therefore gives eight characters that
    ''' sort in date order as text.
    ''' </summary>
    Public Function convertBoneDateFormat11(ByVal dateval As Date) As String
        Dim returnval As String
        returnval = dateval.Year & Format(dateval.Month, "00") & Format(dateval.Day, "00")
        Return returnval
    End Function
    ''' <summary>
    ''' Matching is a case-sensitive prefix test on the process name. Only the first match is
    ''' killed, and True is returned. False means no process matched. Kill can throw if the process
    ''' cannot be ended; initialize's catch then reports it.
    ''' </summary>
    Public Function FindAndKillProcess(ByVal name As String) As Boolean
        For Each clsProcess As Process In Process.GetProcesses()
            If clsProcess.ProcessName.StartsWith(name) Then
                clsProcess.Kill()
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Any exception here is swallowed by the empty catch. A failure while closing forms therefore
    ''' leaves Application.Exit unreached.
    ''' </summary>
    Public Overrides Sub Handle_SBO_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes)

        Try
            Dim CloseRowIDIndex As Integer

            Select Case EventType

                Case SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged
                    ' Drops the DI connection and reconnects through the inherited ConnectToSBO.
                    ' If that fails, the add-on exits instead of running without a company.
                    SBO_Company.Disconnect()
                    If Not ConnectToSBO() Then
                        System.Windows.Forms.Application.Exit()
                    End If

                ' Language changes need no action; the case only keeps them out of the other
                ' branches.
                Case SAPbouiCOM.BoAppEventTypes.aet_LanguageChanged
                Case SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition
                    MsgBox("The UIServer, which is essential for Add-On functionalities" & vbCrLf &
                    " has been stopped. The Add-On ROL is closing down." & vbCrLf &
                    "Please restart SAP Business One.", MsgBoxStyle.Critical, "Warning")
                    System.Windows.Forms.Application.Exit()
                Case SAPbouiCOM.BoAppEventTypes.aet_ShutDown
                    ' Closes every client form whose UniqueID belongs to a form this add-on has
                    ' open, then exits. Positions count from 0; the walk goes from the last one down,
                    ' as closing a form shifts the positions after it.
                    For CloseRowIDIndex = SBO_Application.Forms.Count - 1 To 0 Step -1
                        For Each sboForm As SBO_Form In col_SBOFormsOpened
                            If sboForm.UniqueID = SBO_Application.Forms.Item(CloseRowIDIndex).UniqueID Then
                                SBO_Application.Forms.Item(CloseRowIDIndex).Close()
                            End If
                        Next
                    Next
                    System.Windows.Forms.Application.Exit()
            End Select

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Both the before and after branches dispatch the same way. The target form is picked by the
    ''' client's active form, not by anything in BusinessObjectInfo. BubbleEvent is passed ByRef, so
    ''' a handler can cancel a before-action event.
    ''' </summary>
    Public Overrides Sub Handle_SBO_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        Try

            If BusinessObjectInfo.BeforeAction Then
                If col_SBOFormsOpened.Count <> 0 Then
                    For Each sboForm As SBO_Form In col_SBOFormsOpened
                        If sboForm.UniqueID = SBO_Application.Forms.ActiveForm.UniqueID Then
                            sboForm.HANDLE_FORMDATA_EVENTS(BusinessObjectInfo, BubbleEvent)
                        End If
                    Next
                End If

            Else 'after event
                If col_SBOFormsOpened.Count <> 0 Then
                    For Each sboForm As SBO_Form In col_SBOFormsOpened
                        If sboForm.UniqueID = SBO_Application.Forms.ActiveForm.UniqueID Then
                            sboForm.HANDLE_FORMDATA_EVENTS(BusinessObjectInfo, BubbleEvent)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            SBO_Application.MessageBox(ex.Message, 1, "Ok", "")
        End Try

    End Sub

    Public Overrides Sub Handle_SBO_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Try
            Dim blnModalFormEventAllowed As Boolean
            Dim oFrm As SAPbouiCOM.Form
            ' Modal guard. When a modal form UID is set and the event belongs to another form, the
            ' open client forms are searched for the modal one. If it is found, it is selected if
            ' needed and the event is cancelled. If the loop finds no such form, the marker is
            ' cleared so later events pass.
            If Not IsNothing(mst_FormUIDModal) Then
                If FormUID <> mst_FormUIDModal Then
                    blnModalFormEventAllowed = False
                    For Each oFrm In SBO_Application.Forms
                        If oFrm.UniqueID = mst_FormUIDModal Then
                            If FormUID <> mst_FormUIDModal Then
                                If Not SBO_Application.Forms.Item(mst_FormUIDModal).Selected Then
                                    SBO_Application.Forms.Item(mst_FormUIDModal).Select()
                                End If
                                BubbleEvent = False
                                Exit Sub
                            Else
                                oFrm = Nothing
                                blnModalFormEventAllowed = True
                            End If
                        End If
                    Next oFrm
                    oFrm = Nothing
                    If Not blnModalFormEventAllowed Then
                        mst_FormUIDModal = Nothing
                    End If
                End If
            End If
            ' After-action events first get per-form-type handling. Only type 133 does anything,
            ' and the other listed types fall through with no action.
            If Not pVal.BeforeAction Then
                Select Case pVal.FormType
                    Case "320"
                    Case "142", "651", "134", "149", "139", "143", "141"
                    Case "133"
                        Select Case pVal.EventType
                            Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                                ' Clears the inherited document state, then reloads it from items
                                ' "8" and "10" of the form found by the active form's type and the
                                ' event's FormTypeCount. Because PDocEntry was just set to "", the
                                ' If branch is always taken.
                                DocType = ""
                                PDocEntry = ""
                                PosDate = ""
                                If PDocEntry = "" Then
                                    Dim frmCopy As SAPbouiCOM.Form
                                    frmCopy = SBO_Application.Forms.GetFormByTypeAndCount(SBO_Application.Forms.ActiveForm.Type, pVal.FormTypeCount)
                                    PDocEntry = frmCopy.Items.Item("8").Specific.value
                                    PosDate = frmCopy.Items.Item("10").Specific.value
                                    PDocType = "ARInvoice"
                                Else

                                End If
                            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                                Dim fid As String = "133"
                                DocType = "ARInvoice"
                                ' Creates the Cfrm_ARInv wrapper for the loaded form with type
                                ' "133" and DocType "ARInvoice". The local reference is dropped
                                ' straight away.
                                Dim oSBO_Frm As SBO_Form = New Cfrm_ARInv(Me, FormUID, fid, DocType)
                                oSBO_Frm = Nothing
                        End Select

                    Case "50103"
                End Select

                ' Here the wrapper is matched by the event's FormUID, unlike the menu and
                ' form-data handlers, which match the active form.
                For Each sboForm As SBO_Form In col_SBOFormsOpened
                    If sboForm.UniqueID = FormUID Then
                        sboForm.HANDLE_FORM_EVENTS(FormUID, pVal, BubbleEvent)
                    End If
                Next

            Else
                Dim intFType As Integer = pVal.FormType
                ' Before-action item events skip the form-type handling and go straight to the
                ' matching wrapper, whose BubbleEvent can cancel the action.
                For Each sboForm As SBO_Form In col_SBOFormsOpened
                    If sboForm.UniqueID = FormUID Then
                        sboForm.HANDLE_FORM_EVENTS(FormUID, pVal, BubbleEvent)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Shows the full exception in a dialog and the short message on the status bar.
            MsgBox(ex.ToString)
            SBO_Application.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub

    Public Overrides Sub Handle_SBO_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        Try
            Dim blnModalFormEventAllowed As Boolean
            Dim oSBO_Form As SBO_Form

            ' Menu modal guard. It searches the add-on's own wrappers, not the client forms. The
            ' modal wrapper decides through ModalFormEventAllowed, and False cancels the menu
            ' event. If no wrapper matches, the marker is cleared.
            If Not IsNothing(mst_FormUIDModal) Then
                blnModalFormEventAllowed = False
                For Each oSBO_Form In col_SBOFormsOpened
                    If oSBO_Form.UniqueID = mst_FormUIDModal Then
                        blnModalFormEventAllowed = True
                        If Not oSBO_Form.ModalFormEventAllowed(pVal) Then
                            BubbleEvent = False
                            Exit Sub
                        End If
                    End If
                Next oSBO_Form
                oSBO_Form = Nothing
                If Not blnModalFormEventAllowed Then
                    mst_FormUIDModal = Nothing
                End If
            End If

            ' Before and after menu events both go to the wrapper whose UniqueID equals the active
            ' form's.
            If pVal.BeforeAction Then

                If col_SBOFormsOpened.Count <> 0 Then
                    For Each sboForm As SBO_Form In col_SBOFormsOpened
                        If sboForm.UniqueID = SBO_Application.Forms.ActiveForm.UniqueID Then
                            sboForm.HANDLE_MENU_EVENTS(pVal, BubbleEvent)
                        End If
                    Next
                End If
            Else
                If col_SBOFormsOpened.Count <> 0 Then
                    For Each sboForm As SBO_Form In col_SBOFormsOpened
                        If sboForm.UniqueID = SBO_Application.Forms.ActiveForm.UniqueID Then
                            sboForm.HANDLE_MENU_EVENTS(pVal, BubbleEvent)
                        End If
                    Next
                End If

            End If

        Catch ex As Exception
            Me.SBO_Application.MessageBox(ex.ToString, 1, "Ok", "")
            ' Errors leave the inherited BlockEvents flag False, whatever a handler set it to.
            Me.BlockEvents = False
        End Try
    End Sub


    ''' <summary>
    ''' Status bar events are received but ignored.
    ''' </summary>
    Public Overrides Sub SBO_Application_StatusBarEvent(ByVal Text As String, ByVal MessageType As SAPbouiCOM.BoStatusBarMessageType)

    End Sub

    ''' <summary>
    ''' Wraps a raw window handle as an IWin32Window, so it can be passed where WinForms expects an
    ''' owner window, such as a dialog's owner.
    ''' </summary>
    Public Class WindowWrapper
        Implements System.Windows.Forms.IWin32Window
        Public Sub New(ByVal handle As System.IntPtr)
            _hwnd = handle
        End Sub

        Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return _hwnd
            End Get
        End Property

        Private _hwnd As System.IntPtr
    End Class
End Class
