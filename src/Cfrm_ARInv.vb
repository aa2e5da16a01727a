Imports SAPbobsCOM
Imports System.Xml.Serialization
Imports System.Runtime.CompilerServices
Imports Integration_AddonBase
Imports Integration_Enums


Public Class Cfrm_ARInv
    Inherits SBO_Form

    ''' <summary>
    ''' These recordsets are shared between GenerateEWaybillNo, UpdateEWaybillNo and
    ''' CancelEWaybillNo and the payload builders they call. Each of the three entry methods assigns
    ''' new recordsets to rsSetup, rsInvoice, rsWriteBack and rsGstin, queries them, and releases
    ''' them before returning. The payload builders read rsSetup and rsInvoice directly instead of
    ''' taking parameters, so they only work during one of those calls. rsdatediff is created and
    ''' released inside the cancel-button branch alone.
    ''' </summary>
    Private rsSetup, rsWriteBack, rsInvoice, rsGstin, rsdatediff As SAPbobsCOM.Recordset
    Private DocTypes As String
    ''' <summary>
    ''' Header (OINV) and line (INV1) data sources. They are attached to the form once, in the
    ''' constructor.
    ''' </summary>
    Private oDBDataSource, oDBDataSource1 As SAPbouiCOM.DBDataSource
    ''' <summary>
    ''' oItemRef holds item "1" and serves as the layout anchor for the two added buttons.
    ''' oUpdateItem and oCancelItem are the added items, and the two Button fields are their typed
    ''' views.
    ''' </summary>
    Private oItemRef, oUpdateItem, oCancelItem As SAPbouiCOM.Item
    Private oUpdateButton, oCancelButton As SAPbouiCOM.Button

    ''' <summary>
    ''' Loads the form from XML through the base class, then adds two hidden buttons for e-way bill
    ''' update and cancel next to item 1. pst_DocType is kept in DocTypes. Any exception during
    ''' setup is shown on the status bar and does not stop the form from opening.
    ''' </summary>
    Public Sub New(ByRef ParentAddon As SBO_AddOn, Optional ByVal pst_FormUID As String = "", Optional ByVal pst_FormType As String = "", Optional ByVal pst_DocType As String = "")
        ' The base constructor receives the load type, form type and form UID. The later steps
        ' depend on it having produced m_SBO_Form.
        MyBase.New(ParentAddon, enSBO_LoadFormTypes.sBO_FromXml, pst_FormType, "", pst_FormUID, "")
        Try
            DocTypes = pst_DocType
            ' If the base class produced no form, the constructor stops here, before any data
            ' source or button is added.
            If m_SBO_Form Is Nothing Then Exit Sub
            ' Binding the invoice header table to the form, so its fields can back form items.
            oDBDataSource = m_SBO_Form.DataSources.DBDataSources.Add("OINV")
            oDBDataSource1 = m_SBO_Form.DataSources.DBDataSources.Add("INV1")
            ' Unfreezing here lets the form repaint as the buttons are added.
            m_SBO_Form.Freeze(False)

            ' Every position and size of the new buttons is derived from item 1, so they stay in
            ' line with it whatever size the XML gives that item.
            oItemRef = m_SBO_Form.Items.Item("1")
            ' Add a new button to the right of item 1, with the same size.

            oUpdateItem = m_SBO_Form.Items.Add("EWAYU", SAPbouiCOM.BoFormItemTypes.it_BUTTON)

            ' Same top as item 1, so both new buttons share its row.
            oUpdateItem.Top = oItemRef.Top
            ' For example, if item 1 is at Left 6 and Width 65, "Update EWB" is placed at 171.
            oUpdateItem.Left = oItemRef.Left + m_SBO_Form.Items.Item("1").Width + 100
            ' Same width as item 1. The cancel button's left edge depends on this width, which
            ' keeps the 20-unit gap.
            oUpdateItem.Width = m_SBO_Form.Items.Item("1").Width
            ' Same height as item 1, so the row looks uniform.
            oUpdateItem.Height = m_SBO_Form.Items.Item("1").Height

            ' Cast the new button item as a button, so that we can set the button's caption.
            oUpdateButton = oUpdateItem.Specific
            ' This caption is only text. Events are routed by the item UID "EWAYU", so renaming
            ' the caption does not affect handling.
            oUpdateButton.Caption = "Update EWB"

            ' This reads the same item 1 again. The second button is positioned from it just as
            ' the first was.
            oItemRef = m_SBO_Form.Items.Item("1")
            ' Add a second button further to the right of item 1, with the same size.

            oCancelItem = m_SBO_Form.Items.Add("EWAYC", SAPbouiCOM.BoFormItemTypes.it_BUTTON)

            ' Top aligned with item 1, like the update button.
            oCancelItem.Top = oItemRef.Top
            ' With the same sizes, "Cancel EWB" is placed at 256, which leaves a 20-unit gap after
            ' "Update EWB" (171 + 65 = 236).
            oCancelItem.Left = oItemRef.Left + m_SBO_Form.Items.Item("1").Width + m_SBO_Form.Items.Item("1").Width + 120
            ' Width copied from item 1, matching the update button.
            oCancelItem.Width = m_SBO_Form.Items.Item("1").Width
            ' Height copied from item 1.
            oCancelItem.Height = m_SBO_Form.Items.Item("1").Height

            ' Cast the new button item as a button, so that we can set the button's caption.
            oCancelButton = oCancelItem.Specific
            ' Cancel presses are routed by the UID "EWAYC", not by this caption.
            oCancelButton.Caption = "Cancel EWB"
            ' Both buttons start hidden. The activate and data-load handlers show one of them
            ' later, depending on the total and the series.
            If FormItem("EWAYU").Visible = True Then
                FormItem("EWAYU").Visible = False
            End If

            If FormItem("EWAYC").Visible = True Then
                FormItem("EWAYC").Visible = False
            End If
            ' A final unfreeze once all items exist, so the form redraws with both buttons in
            ' place and hidden.
            m_SBO_Form.Freeze(False)
        Catch ex As Exception
            ' Setup errors only reach the status bar, so the form stays open even if the buttons
            ' could not be added.
            SBO_Application.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub

    ''' <summary>
    ''' Gate checked in add mode before the e-way bill prompt. A False result cancels the add. The
    ''' body only assigns True, so the prompt step always follows.
    ''' </summary>
    Function ValidateMatrix() As Boolean
        Try
            ValidateMatrix = True
        Catch ex As Exception
            SBO_Application.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            ValidateMatrix = False
        End Try
    End Function

    ''' <summary>
    ''' Before-action events handle three things: confirming an Escape close, preparing e-way bill
    ''' generation when button 1 is pressed in add mode, and running the update or cancel service
    ''' for the two added buttons. After-action events only adjust which added button is visible
    ''' when the form is activated. Setting BubbleEvent to False in a before-action branch stops the
    ''' platform from going on with that event.
    ''' </summary>
    Public Overrides Sub HANDLE_FORM_EVENTS(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pVal.Before_Action = True Then

                ' Cases with no body are listed but take no action, so those events pass through
                ' unchanged.
                Select Case pVal.EventType
                    Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                    Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS

                    Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                        ' CharPressed holds the key code, so it is compared with the Escape key
                        ' value from Windows Forms.
                        If pVal.CharPressed = System.Windows.Forms.Keys.Escape Then
                            Dim val As Integer
                            ' The platform's MessageBox returns the 1-based position of the
                            ' clicked button: 1 for "Ok", 2 for "Cancel".
                            val = SBO_Application.MessageBox("Do You Want Close This Form?", , "Ok", "Cancel")
                            If val = 1 Then
                                ' The Escape event is swallowed because the form is closed right
                                ' here.
                                BubbleEvent = False
                                ' Switching to OK mode first marks the form as unchanged, so Close
                                ' does not stop for pending edits.
                                m_SBO_Form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                                m_SBO_Form.Close()
                            End If
                            ' Choosing Cancel also swallows the Escape, so the form stays open and
                            ' nothing else reacts to the key.
                            If val = 2 Then
                                BubbleEvent = False
                            End If
                        End If

                    Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD
                    Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD

                    ' Button presses are handled before the action, so a press can still be vetoed
                    ' through BubbleEvent.
                    Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                        Select Case pVal.ItemUID
                            ' Item "1" is the form's main action button. Its behaviour depends on
                            ' the form mode, and only add mode has work here.
                            Case "1"
                                ' Holds the side form that carries the user-defined fields. It is
                                ' looked up through the active form, so the active form is assumed
                                ' to be this invoice form.
                                Dim oUDFForm As SAPbouiCOM.Form
                                ' User-defined fields are read from the side form linked to the
                                ' active form through UDFFormUID.
                                oUDFForm = SBO_Application.Forms.Item(SBO_Application.Forms.ActiveForm.UDFFormUID)

                                Dim oEWBCombo As SAPbouiCOM.ComboBox
                                oEWBCombo = oUDFForm.Items.Item("U_ADFLG").Specific ''Auto Delivery Flag
                                ' This runs for every press of button 1 in any mode, before the
                                ' mode is checked.
                                oEWBCombo.Select("Y", SAPbouiCOM.BoSearchKey.psk_ByValue)

                                ' The flag is reset on every press so that a "Yes" given for an
                                ' earlier document does not trigger generation for this one.
                                EWBillFlag = "N"
                                ' DocNumber is a shared field read by the after-add handler and
                                ' the service queries to find the invoice by DocNum. It has to be
                                ' captured now, while item 8 still shows the number for the
                                ' document being added.
                                DocNumber = FormText("8").Value.Trim()
                                ' The first-row value of column 43 in matrix 38 decides, together
                                ' with the total, whether the e-way bill prompt is shown.
                                Dim subsupty As String
                                ' Only row 1 of matrix 38 is read.
                                subsupty = FormCellEdit("38", "43", 1).Value
                                ' Only add mode prepares generation. The find and update branches
                                ' below are empty, so pressing button 1 in those modes only resets
                                ' the flag and DocNumber.
                                If m_SBO_Form.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then

                                    ' The total is read as text with "INR" removed. Text that CDec
                                    ' cannot parse raises an exception. The outer catch shows the
                                    ' exception and leaves BubbleEvent unchanged.
                                    Dim AMT As Decimal = CDec(FormText("29").Value.Replace("INR", "").Trim)
                                    ' Only totals of 50000 or more ask for e-way bill generation.
                                    ' A first-line column value of "13" skips the prompt.
                                    If AMT >= 50000 And subsupty <> "13" Then
                                        ' If the gate fails, the add is cancelled and the handler
                                        ' exits without asking.
                                        If ValidateMatrix() = True Then
                                            Dim val As Integer
                                            ' Button 1 of this box is "Yes". Only that answer sets
                                            ' EWBillFlag, which the data-add handler checks after
                                            ' the invoice is saved.
                                            val = SBO_Application.MessageBox("Do You Want To Continue For E-Way Bill Generation,Continue", , "Yes", "No")
                                            If val = 1 Then
                                                EWBillFlag = "Y"
                                            Else
                                                ' Answering "No" cancels the add itself, not just
                                                ' the e-way bill step.
                                                BubbleEvent = False
                                            End If
                                        Else
                                            ' Cancelling the add here means no document is saved,
                                            ' so the data-add handler never runs for this press.
                                            BubbleEvent = False
                                            Exit Sub
                                        End If

                                    End If
                                ElseIf m_SBO_Form.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                                ElseIf m_SBO_Form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then

                                End If


                            ' Update button: sends a vehicle-update request for an invoice that
                            ' already holds a bill number.
                            Case "EWAYU"

                                Dim Subsuplytype As String
                                Subsuplytype = FormCellEdit("38", "43", 1).Value


                                ' The update queries find the invoice through DocNumber, so it is
                                ' refreshed from item 8 before UpdateEWaybillNo runs.
                                DocNumber = FormText("8").Value.Trim
                                Dim oUDFForm As SAPbouiCOM.Form
                                oUDFForm = SBO_Application.Forms.Item(SBO_Application.Forms.ActiveForm.UDFFormUID)
                                Dim EWBNumber As SAPbouiCOM.EditText
                                ' U_WayBillNo is written by GenerateEWaybillNo after a successful
                                ' generation. This is where the update and cancel buttons read it.
                                EWBNumber = oUDFForm.Items.Item("U_WayBillNo").Specific
                                ' It starts empty, so the message for a missing bill number has
                                ' nothing after its colon.
                                Dim UpdateStatus As String = ""

                                ' An update is only attempted when the invoice already holds a
                                ' bill number.
                                If EWBNumber.Value <> "" Then

                                    ' The result is the service reply with its prefix, an
                                    ' exception message, or "" when no setup or invoice row
                                    ' matched.
                                    UpdateStatus = UpdateEWaybillNo()
                                    ' An empty result, meaning nothing was sent, produces no
                                    ' message.
                                    If UpdateStatus <> "" Then
                                        ' Any non-empty result is shown here, whether it is a
                                        ' service reply or exception text from UpdateEWaybillNo.
                                        SBO_Application.StatusBar.SetText("E-Waybill Updation Status:" + UpdateStatus, SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

                                    End If
                                Else
                                    ' UpdateStatus is still "" on this path, so the message ends
                                    ' at the colon.
                                    SBO_Application.StatusBar.SetText("Already generated E-Waybill No is Empty:" + UpdateStatus, SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                                End If

                            ' Cancel button: checks the age of the invoice, then sends a cancel
                            ' request.
                            Case "EWAYC"

                                Dim oUDFForm As SAPbouiCOM.Form
                                oUDFForm = SBO_Application.Forms.Item(SBO_Application.Forms.ActiveForm.UDFFormUID)
                                Dim EWBNumber As SAPbouiCOM.EditText
                                EWBNumber = oUDFForm.Items.Item("U_WayBillNo").Specific
                                Dim UpdateStatus As String = ""

                                ' With no stored bill number, neither the age check nor the
                                ' service call runs.
                                If EWBNumber.Value <> "" Then
                                    Dim Subsuplytype As String
                                    Subsuplytype = FormCellEdit("38", "43", 1).Value

                                    ' A new recordset is used for the age query. It is released on
                                    ' both the blocked path and the allowed path.
                                    rsdatediff = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    ' DocNumber is refreshed before the query, so the age check
                                    ' and CancelEWaybillNo look at the same document number.
                                    DocNumber = FormText("8").Value.Trim()
                                    ' The age is taken from the invoice with the highest DocEntry
                                    ' for this DocNum, measured against the database server's
                                    ' clock, not the client's.
                                    rsdatediff.DoQuery("select datediff(dd,CreateDate,getdate()) from OINV  where docentry in (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc)")

                                    ' DATEDIFF(dd, ...) counts calendar-day boundaries, not
                                    ' 24-hour spans. The check passes while the result is 0 or 1.
                                    ' For example, an invoice created on day D can still be
                                    ' cancelled on day D+1 at any hour, and is blocked from day
                                    ' D+2.
                                    If rsdatediff.Fields.Item(0).Value > 1 Then
                                        ' Released before the early exit, since the release
                                        ' further down is skipped on this path.
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(rsdatediff)
                                        SBO_Application.StatusBar.SetText("E-Waybill Cancellation Process possible Within 24 hours Only", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                                        ' This stops the press from going any further, and the
                                        ' service is never contacted.
                                        BubbleEvent = False : Exit Sub
                                    End If
                                    ' Released on the allowed path before CancelEWaybillNo
                                    ' replaces the other shared recordsets.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(rsdatediff)
                                    ' Returns "" when the invoice is not marked cancelled in the
                                    ' ERP or no setup row matches. In that case no status is
                                    ' shown.
                                    UpdateStatus = CancelEWaybillNo()
                                    ' Only a non-empty result, from the service or an exception,
                                    ' is shown.
                                    If UpdateStatus <> "" Then
                                        SBO_Application.StatusBar.SetText("E-Waybill Cancel Status:" + UpdateStatus, SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

                                    End If
                                Else
                                    SBO_Application.StatusBar.SetText("Already generated E-Waybill No is Empty:" + UpdateStatus, SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                                End If
                        End Select

                End Select
            Else
                ' After-action branch. Only form activation does any work here.
                Select Case pVal.EventType
                    ' Activation runs every time the form gains focus. The update and cancel
                    ' buttons are therefore re-evaluated whenever the user comes back to the form.
                    Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE

                        Dim subsupty As String
                        subsupty = FormCellEdit("38", "43", 1).Value
                        ' DocNumber is refreshed on every activation, so it follows the document
                        ' currently shown.
                        DocNumber = FormText("8").Value.Trim()

                        ' Only existing documents (update or OK mode) can have their buttons
                        ' shown. In add and find modes both keep their current visibility.
                        If (m_SBO_Form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or m_SBO_Form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE) Then

                            ' Item 29 holds the total, with the currency text removed. For
                            ' example, "INR 60000.00" becomes "60000.00".
                            If FormText("29").Value.Replace("INR", "").Trim <> "" Then
                                ' The trimmed text is compared with a number, so VB converts it to
                                ' a number at run time. Text that will not convert raises an
                                ' exception.
                                If FormText("29").Value.Replace("INR", "").Trim >= 50000 Then
                                    ' Series "4" shows only Cancel, other series show only Update,
                                    ' and totals below 50000 hide both. An empty total leaves both
                                    ' as they were. The same rules are repeated on data load and
                                    ' must stay in step.
                                    If FormCombo("81").Value.Trim = "4" Then ''Credit Note

                                        ' Each visibility change is guarded by a check of the
                                        ' current state, so nothing is set when the state is
                                        ' already correct.
                                        If FormItem("EWAYC").Visible = False Then
                                            FormItem("EWAYC").Visible = True
                                        End If

                                        If FormItem("EWAYU").Visible = True Then
                                            FormItem("EWAYU").Visible = False
                                        End If
                                    Else
                                        ' Non-"4" series with a total of 50000 or more show only
                                        ' the update button. For example, series "1" and
                                        ' "60000.00" show Update EWB.
                                        If FormItem("EWAYU").Visible = False Then
                                            FormItem("EWAYU").Visible = True
                                        End If
                                        If FormItem("EWAYC").Visible = True Then
                                            FormItem("EWAYC").Visible = False
                                        End If
                                    End If

                                Else
                                    ' For example, a total of "49999.99" hides both buttons
                                    ' whatever the series.
                                    If FormItem("EWAYU").Visible = True Then
                                        FormItem("EWAYU").Visible = False
                                    End If
                                    If FormItem("EWAYC").Visible = True Then
                                        FormItem("EWAYC").Visible = False
                                    End If
                                End If
                            End If

                        End If

                    ' Form load, unload, key-down and the after-action press of button 1 are
                    ' listed without any action.
                    Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD

                    Case SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD

                    Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                        Select Case pVal.ItemUID
                            Case "1"

                        End Select

                    Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN

                End Select
            End If
        Catch ex As Exception
            ' Any exception in the handler ends up here. BubbleEvent keeps whatever value it had,
            ' so the event usually continues.
            SBO_Application.MessageBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the JSON text for a vehicle-update request from the setup row in rsSetup and the
    ''' current row of rsInvoice. The text is assembled line by line, so commas and quotes are
    ''' written by hand. It returns "" when rsInvoice has no rows, and Update then sends an empty
    ''' body.
    ''' </summary>
    Private Function UpdatePayload() As String
        Dim FinalResult As String = ""

        If rsInvoice.RecordCount > 0 Then
            ' The newlines only format the text. Each line holds one JSON member and the comma
            ' that ends it.
            FinalResult = FinalResult & ("{") & System.Environment.NewLine
            ' The action name tells the service that this is a vehicle update.
            FinalResult = FinalResult & ("""action"":""EWB_UPDVEH"",") & System.Environment.NewLine
            ' bp_id comes from the setup row in rsSetup and the bill number from rsInvoice's current
            ' row. Both recordsets must be live when this runs.
            FinalResult = FinalResult & ("""bpId"":""" + rsSetup.Fields.Item("bp_id").Value.ToString + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""dist"":""ERP"",") & System.Environment.NewLine

            FinalResult = FinalResult & ("""ewbs"":[") & System.Environment.NewLine
            ' The bill number stored by generation is the only element of the ewbs array.
            FinalResult = FinalResult & (" """ & rsInvoice.Fields.Item("U_WayBillNo").Value.ToString + """") & System.Environment.NewLine
            FinalResult = FinalResult & ("],") & System.Environment.NewLine


            ' The location name is sent as the place of dispatch, and its state GSTCode as the
            ' state code.
            FinalResult = FinalResult & ("""frmPlace"":""" + rsInvoice.Fields.Item("from_tdr_name").Value.ToString + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""frmStateCd"":""" + rsInvoice.Fields.Item("from_state_code").Value.ToString + """,") & System.Environment.NewLine

            ' transId is always empty in the update request.
            FinalResult = FinalResult & ("""transId"":"""",") & System.Environment.NewLine
            ' The update always sends transport mode 1. Transporter name, document and distance
            ' are sent empty; only the vehicle number and reason code come from the invoice.
            FinalResult = FinalResult & ("""transMode"":1,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""dist"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""transName"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""transDocNo"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""transDocDt"":"""",") & System.Environment.NewLine
            ' Taken from the invoice's U_VehicleNo column. Commas and quotes in it are not escaped
            ' here.
            FinalResult = FinalResult & ("""vehicleNo"":""" + rsInvoice.Fields.Item("vehicle_no").Value.ToString + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""remDist"":"""",") & System.Environment.NewLine
            ' U_URsnCode is selected by all three invoice queries, so the update payload can be
            ' built from any of them.
            FinalResult = FinalResult & ("""rsnCode"":""" + rsInvoice.Fields.Item("U_URsnCode").Value.ToString + """,") & System.Environment.NewLine
            ' The remark is always the fixed text "Update".
            FinalResult = FinalResult & ("""rmrk"":""Update"",") & System.Environment.NewLine

            ' This is the last member, so it has no trailing comma and the object closes on the
            ' next line.
            FinalResult = FinalResult & ("""truckDriverNo"":""""") & System.Environment.NewLine
            FinalResult = FinalResult & ("}") & System.Environment.NewLine
        End If


        Return FinalResult
    End Function

    ''' <summary>
    ''' Builds the JSON text for a cancel request. Only bpId, the bill number and the reason code
    ''' come from data, and the other members are sent empty or as the fixed remark "Cancel". Like
    ''' UpdatePayload, it reads the current rows of the shared recordsets and returns "" when
    ''' rsInvoice is empty.
    ''' </summary>
    Private Function CancelPayload() As String
        Dim FinalResult As String = ""

        If rsInvoice.RecordCount > 0 Then
            FinalResult = FinalResult & ("{") & System.Environment.NewLine
            FinalResult = FinalResult & ("""action"":""EWB_CANCEL"",") & System.Environment.NewLine
            ' bpId is read from the setup row selected by CancelEWaybillNo's setup query, which
            ' includes u_bp_id.
            FinalResult = FinalResult & ("""bpId"":""" + rsSetup.Fields.Item("bp_id").Value.ToString + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""dist"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""ewbs"": [") & System.Environment.NewLine
            ' The stored bill number is the only element of ewbs. It is the same number the cancel
            ' button checked for being non-empty.
            FinalResult = FinalResult & (" """ & rsInvoice.Fields.Item("U_WayBillNo").Value.ToString + """") & System.Environment.NewLine
            FinalResult = FinalResult & ("],") & System.Environment.NewLine
            FinalResult = FinalResult & ("""frmPlace"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""frmStateCd"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""fromDate"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""ftp"":"""",") & System.Environment.NewLine
            ' The remark is always the fixed text "Cancel".
            FinalResult = FinalResult & ("""rmrk"":""Cancel"",") & System.Environment.NewLine
            ' U_RsnCode is selected only by the cancel query (a.U_RsnCode). Reached from any other
            ' query, this line fails, so jsonresult("C") must only run after CancelEWaybillNo has
            ' filled rsInvoice.
            FinalResult = FinalResult & ("""rsnCode"": """ + rsInvoice.Fields.Item("U_RsnCode").Value.ToString + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""source"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""toDate"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""transDocDt"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""transDocNo"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""transId"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""transMode"":"""",") & System.Environment.NewLine
            FinalResult = FinalResult & ("""transName"":"""",") & System.Environment.NewLine
            ' This is the last member, with no trailing comma.
            FinalResult = FinalResult & ("""vehicleNo"":""""") & System.Environment.NewLine
            FinalResult = FinalResult & ("}") & System.Environment.NewLine
        End If


        Return FinalResult
    End Function

    ''' <summary>
    ''' Runs the two-step service exchange for generation: a login call, then the action call on
    ''' generateurl with the token appended. All six strings come from the setup row. The result is
    ''' whatever EwaybillClient.generateEwaybill returns, and GenerateEWaybillNo checks it for the
    ''' "EwayBil:" marker.
    ''' </summary>
    Public Function generateEwaybill(ByVal loginurl As String, ByVal ewayusername As String, ByVal ewaypassword As String, ByVal ewayauthousername As String, ByVal ewayauthopassword As String, ByVal generateurl As String) As String
        Dim Result As String

        Dim ewbClient As EwaybillClient = Nothing

        ' A new client is created for every request, so no token is kept between requests.
        ewbClient = New EwaybillClient()

        Dim authoStr As String
        Dim authoUrl As String
        Dim datavalue As String
        Dim loginRequestUrl As String
        Dim accessToken As String = ""

        ' The login URL is extended with "&username=...", so the configured URL must already
        ' contain a query string.
        loginRequestUrl = loginurl & "&username=" & ewayusername & "&password=" & ewaypassword

        Dim authoCredentials As String = ewayauthousername & ":" & ewayauthopassword
        ' The API user and password are joined as "user:password", UTF-8 encoded and Base64
        ' encoded, then passed to the login call.
        authoStr = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(authoCredentials))

        ' The encoded credentials, the login URL and the plain user name and password are all
        ' passed to the login call, and its return value is used as the token.
        accessToken = ewbClient.GetDataFromService(authoStr, loginRequestUrl, ewayusername, ewaypassword)
        ' Whatever the login call returns is appended unchanged to the action URL.
        authoUrl = generateurl & accessToken

        ' jsonresult("A") reads rsSetup and rsInvoice, so this method only works while
        ' GenerateEWaybillNo has them queried and on their first rows.
        datavalue = jsonresult("A")
        ' The same user name and password go to the action call as to the login call.
        Result = ewbClient.generateEwaybill(authoUrl, datavalue, ewayusername, ewaypassword)

        Return Result
    End Function

    ''' <summary>
    ''' Same login-then-action sequence as generateEwaybill, but with the update URL and the update
    ''' payload. It relies on UpdateEWaybillNo having filled rsSetup and rsInvoice.
    ''' </summary>
    Public Function Update(ByVal loginurl As String, ByVal ewayusername As String, ByVal ewaypassword As String, ByVal ewayauthousername As String, ByVal ewayauthopassword As String, ByVal Updateurl As String) As String
        Dim Result As String

        Dim ewbClient As EwaybillClient = Nothing

        ewbClient = New EwaybillClient()

        Dim authoStr As String
        Dim authoUrl As String
        Dim datavalue As String
        Dim loginRequestUrl As String
        Dim accessToken As String = ""

        ' The login URL is built exactly as in generateEwaybill, so the configured URL must
        ' already contain a query string.
        loginRequestUrl = loginurl & "&username=" & ewayusername & "&password=" & ewaypassword

        Dim authoCredentials As String = ewayauthousername & ":" & ewayauthopassword
        authoStr = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(authoCredentials))

        accessToken = ewbClient.GetDataFromService(authoStr, loginRequestUrl, ewayusername, ewaypassword)
        ' The token returned by the login call is appended unchanged to the update URL.
        authoUrl = Updateurl & accessToken

        ' UpdatePayload reads U_URsnCode, which the update invoice query selects.
        datavalue = jsonresult("U")
        ' The reply is returned unchanged. UpdateEWaybillNo strips the "EwayBilU:" prefix only
        ' from the copy it stores.
        Result = ewbClient.UpdateEwaybill(authoUrl, datavalue, ewayusername, ewaypassword)

        Return Result
    End Function

    ''' <summary>
    ''' Same login-then-action sequence, with the cancel URL and cancel payload. It must run while
    ''' CancelEWaybillNo holds the cancel query in rsInvoice, because that query is the one that
    ''' selects U_RsnCode.
    ''' </summary>
    Public Function Cancel(ByVal loginurl As String, ByVal ewayusername As String, ByVal ewaypassword As String, ByVal ewayauthousername As String, ByVal ewayauthopassword As String, ByVal Cancelurl As String) As String
        Dim Result As String
        Dim loginRequestUrl As String
        Dim ewbClient As EwaybillClient = Nothing

        ewbClient = New EwaybillClient()

        Dim authoStr As String
        Dim authoUrl As String
        Dim datavalue As String
        Dim accessToken As String = ""

        loginRequestUrl = loginurl & "&username=" & ewayusername & "&password=" & ewaypassword

        Dim authoCredentials As String = ewayauthousername & ":" & ewayauthopassword
        ' The API credentials are encoded as "user:password" in UTF-8 and Base64, as in the other
        ' two service methods.
        authoStr = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(authoCredentials))
        accessToken = ewbClient.GetDataFromService(authoStr, loginRequestUrl, ewayusername, ewaypassword)
        ' The login result is appended to the cancel URL exactly as returned.
        authoUrl = Cancelurl & accessToken

        datavalue = jsonresult("C")
        ' CancelEWaybillNo strips the "EwayBilC:" prefix from this reply before storing it.
        Result = ewbClient.CancelEwaybill(authoUrl, datavalue, ewayusername, ewaypassword)

        Return Result
    End Function

    ''' <summary>
    ''' Runs after a successful add when the user agreed to generation. It looks up the location
    ''' GSTIN of the invoice found by DocNumber, selects the setup row for that GSTIN, loads the
    ''' invoice lines, calls the service, and writes either the bill number or an error text back to
    ''' the invoice. Every path releases the four shared recordsets.
    ''' </summary>
    Private Function GenerateEWaybillNo() As Boolean
        Try
            ' Fresh recordsets are placed in the shared fields so that GeneratePayload, called
            ' further down, reads this call's data.
            rsSetup = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsInvoice = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsWriteBack = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsGstin = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


            Dim StrFinalResult As String = ""
            Dim ServiceResult As String
            Dim fromGstin As String

            Dim Sqlstring As String

            ' The first row's location GSTIN chooses the setup row. Invoices whose lines use
            ' locations with different GSTINs are still keyed by this single value.
            Sqlstring = "select c.GSTRegnNo 'from_gstin' from OINV a inner join INV1 b on a.docentry=b.docentry inner join OLCT c on c.Code=b.LocCode inner join Crd1 d on d.CardCode=a.CardCode and a.ShipToCode=d.Address     where a.doctotal>=50000  and a.docentry in (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc) and d.AdresType ='S'"

            ' This query uses the same joins and filters as the invoice query below, so an invoice
            ' that yields no rows here also yields no lines for the payload.
            rsGstin.DoQuery(Sqlstring)
            ' Only column 0 of the first row is read. The inner joins drop lines without a
            ' location or without a ship-to ('S') address matching ShipToCode.
            fromGstin = rsGstin.Fields.Item(0).Value

            ' TOP 1 without ORDER BY returns an arbitrary row if several setup rows share the same
            ' GSTIN.
            Sqlstring = "select  top 1 U_doc_cat as doc_cat, u_bp_id  as bp_id, U_batch_id  as batch_id, U_doc_source  as doc_source, U_dl_key_act as dl_key_act, u_gstin as gstin,U_EWLUrl as 'LoginURL',U_EWUName,U_EWPWD,U_EWAUName,U_EWAUPWD,U_EWGURL from [dbo].[@jalbenex_webserSetup] where u_gstin='" & SqlEscape(fromGstin) & "'"
            ' Only the generation setup query selects U_doc_cat as doc_cat. GeneratePayload reads
            ' that column, so it depends on this query.
            rsSetup.DoQuery(Sqlstring)
            ' Without a setup row for the GSTIN, nothing is sent, StrFinalResult stays empty and
            ' the method returns False.
            If rsSetup.RecordCount > 0 Then
                Dim sql As String
                ' One row per invoice line. It repeats the header columns and adds per-line
                ' product, HSN, quantity and tax rate. Tax codes not listed in a CASE map to '0'.
                ' crt and srt use the same mapping. A missing customer GSTIN falls back to 'URP'.
                ' Addresses are cut to 120 characters. doc_dt uses style 105 (dd-mm-yyyy).
                sql = "Select 1 'sub_suply_typ','INV' 'doc_typ',a.docnum  'doc_no',CONVERT(VARCHAR(10), a.Docdate, 105) 'doc_dt',c.GSTRegnNo 'from_gstin',cast(c.Location as varchar(100)) 'from_tdr_name',cast(ISNULL(cast(c.Street as varchar(100)),'')+' ,'+ISNULL(cast(c.Block as varchar(100)),'')+' ,'+ISNULL(cast(c.Building as varchar(250)),'') as varchar(120)) 'from_addr1',cast(ISNULL(cast(c.Street as varchar(100)),'')+' ,'+ISNULL(cast(c.Block as varchar(100)),'')+' ,'+ISNULL(cast(c.Building as varchar(250)),'') as varchar(120)) 'from_addr2',cast(c.Location as varchar(50)) 'from_place',isnull(c.ZipCode,'')  'from_pincode',(select GSTCode  from OCST where Code=c.State and GSTCode IS not NUll) 'from_state_code',(select GSTCode  from OCST where Code=c.State and GSTCode IS not NUll) 'bill_from_state_code',isnull(d.GSTRegnNo,'URP') 'to_gstin',cast(a.CardName as varchar(100)) 'to_tdr_name',cast(ISNULL(cast(d.Address as varchar(100)),'')+' ,'+ISNULL(cast(d.Address2 as varchar(100)),'')+' ,'+ISNULL(cast(d.Address3 as varchar(250)),'')+' ,'+ISNULL(cast(d.Street as varchar(250)),'')+' ,'+ISNULL(cast(d.Block as varchar(250)),'')+' ,'+ISNULL(cast(d.City as varchar(250)),'') as varchar(120)) 'to_addr1',cast(ISNULL(cast(d.Address as varchar(100)),'')+' ,'+ISNULL(cast(d.Address2 as varchar(100)),'')+' ,'+ISNULL(cast(d.Address3 as varchar(250)),'')+' ,'+ISNULL(cast(d.Street as varchar(250)),'')+' ,'+ISNULL(cast(d.Block as varchar(250)),'')+' ,'+ISNULL(cast(d.City as varchar(250)),'') as varchar(120)) 'to_addr2',cast((select Name  from OCST where Code=d.State and GSTCode IS not NUll) as varchar(50)) 'to_place',isnull(d.ZipCode,'') 'to_pincode',(select GSTCode  from OCST where Code=d.State and GSTCode IS not NUll) 'to_state_code',(select GSTCode  from OCST where Code=d.State and GSTCode IS not NUll) 'bill_to_state_code',a.DocTotal 'val','1' 'trans_mode','' 'trans_dist','' 'trans_name','' 'trans_id','' 'trans_doc_no','' 'trans_doc_dt',a.U_VehicleNo 'vehicle_no','' 'erp_ref_id','' 'item_no',cast(b.Dscription as varchar(100)) 'product_name',cast(b.Dscription as varchar(100)) 'desc',(select ChapterID  from OCHP where AbsEntry=(select ChapterID  from OITM where ItemCode=b.ItemCode)) 'hsn_sc',b.Quantity 'qty',(select SalUnitMsr from OITM where itemcode=b.Itemcode) 'uqc',case when b.taxcode='IGST0' then '0' when b.taxcode='SIGST12' then '12' when b.taxcode='SIGST18' then '18' when b.taxcode='SIGST-AP' then '28'  else '0' end  'irt',case when b.taxcode='GST0' then '0' when b.taxcode='ISDGST18' then '9' when b.taxcode='S_GST18' then '9' when b.taxcode='SGST18.2' then '9' when b.taxcode='SGST-AP' then '14' when b.taxcode='SGST-TN' then '14'  when b.taxcode='SGST-TS' then '14'   when b.taxcode='AGST28TS' then '14' else '0' end 'crt',case when b.taxcode='GST0' then '0' when b.taxcode='ISDGST18' then '9' when b.taxcode='S_GST18' then '9' when b.taxcode='SGST18.2' then '9' when b.taxcode='SGST-AP' then '14' when b.taxcode='SGST-TN' then '14'  when b.taxcode='SGST-TS' then '14'   when b.taxcode='AGST28TS' then '14' else '0' end 'srt','0.00' 'csrt',cast(b.Vatsum as decimal(19,2)) 'taxval','0.00' 'cess_non_advol_value','0.00' 'sum_camt','0.00' 'sum_samt','0.00' 'sum_iamt','0.00' 'sum_csamt','' 'description','0.00' 'cess_non_advol_value','O' 'suply_typ','' 'erp_ref_addr','' 'transaction_type',c.GSTRegnNo 'dispatch_from_gstn',cast(c.Location as varchar(100)) 'dispatch_from_trade_name',d.GSTRegnNo 'ship_to_gstn',cast(a.CardName as varchar(100)) 'ship_to_trade_name','0.00' 'other_value','0.00' 'sum_cess_non_advol_value',isnull(U_WayBillNo,'') 'U_WayBillNo',CANCELED,U_CStatus,U_URsnCode,Comments,a.CreateDate  from OINV a inner join INV1 b on a.docentry=b.docentry inner join OLCT c on c.Code=b.LocCode inner join Crd1 d on d.CardCode=a.CardCode and a.ShipToCode=d.Address     where a.doctotal>=50000  and a.docentry in (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc) and d.AdresType ='S'"
                ' rsInvoice starts on its first row, which GeneratePayload uses for the header
                ' fields before it walks all rows.
                rsInvoice.DoQuery(sql)
                ' With no line rows, for example when the total is under 50000 or no ship-to
                ' address matches, nothing is sent and the method returns False.
                If rsInvoice.RecordCount > 0 Then

                    ' generateEwaybill calls jsonresult("A"), which reads the shared fields rsSetup
                    ' and rsInvoice. Both must be queried and positioned on their first rows before
                    ' this call.
                    ServiceResult = generateEwaybill(rsSetup.Fields.Item("LoginURL").Value, rsSetup.Fields.Item("U_EWUName").Value, rsSetup.Fields.Item("U_EWPWD").Value, rsSetup.Fields.Item("U_EWAUName").Value, rsSetup.Fields.Item("U_EWAUPWD").Value, rsSetup.Fields.Item("U_EWGURL").Value)

                    ' Success is recognised only by the "EwayBil:" marker in the reply. The marker
                    ' is stripped and the rest is stored as the bill number. Any other reply is
                    ' stored as an error text in U_WBEMsg.
                    If ServiceResult.Contains("EwayBil:") Then
                        ' The sub-select picks the highest DocEntry with this DocNum. When several
                        ' invoices share a number, the newest one is the one read and written.
                        rsWriteBack.DoQuery("update OINV set U_WayBillNo='" & SqlEscape(ServiceResult.Replace("EwayBil:", "")) & "' where  DocEntry in  (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc)")

                        ' "success" is set only after the bill-number write completes. If that
                        ' write throws, the catch path stores the error and returns False.
                        StrFinalResult = "success"
                    Else
                        ' Only the "Error Message:" marker is removed. For example, the reply
                        ' "Error Message: x" is stored as " x", with its leading space kept.
                        rsWriteBack.DoQuery("update OINV set U_WBEMsg='" & SqlEscape(ServiceResult.Replace("Error Message:", "")) & "' where  DocEntry in  (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc)")

                    End If
                End If
            End If
            ' Only a stored bill number returns True. A refusal, a missing setup or invoice row, or
            ' an exception returns False, and the caller then shows the service-problem message.
            If StrFinalResult = "success" Then

                ' The method's return value is decided by GenerateEWaybillNo = True below, not by
                ' this text.
                StrFinalResult = "EWaybill Generated  Successfully!!"
                ' The user sees this message box, and then the caller's status-bar message as
                ' well.
                SBO_Application.MessageBox("E-Waybill Generated Successfully!!")
                GenerateEWaybillNo = True

            Else

                GenerateEWaybillNo = False
            End If
            ' Releasing the COM recordsets here ends this call's use of the shared fields. Any
            ' later payload build needs a new entry call.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsSetup)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsWriteBack)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsInvoice)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsGstin)
        Catch ex As Exception
            ' RESULT is assigned here and written straight to the invoice as the stored error.
            RESULT = ex.Message.Trim
            ' Exception text is stored in U_WBEMsg, the same field that holds service refusals.
            rsWriteBack.DoQuery("update OINV set U_WBEMsg='" & SqlEscape(RESULT) & "' where  DocEntry in  (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc)")

            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsSetup)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsWriteBack)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsInvoice)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsGstin)
            ' Every exception leads to False, so the caller shows its service-problem message.
            GenerateEWaybillNo = False
        End Try

    End Function

    ''' <summary>
    ''' Handles the update button. It finds the location GSTIN and setup row, loads the invoice
    ''' lines, sends the vehicle update, and stores the reply in U_CStatus. It returns the raw
    ''' reply, "" when nothing matched, or exception text, and the button handler shows any
    ''' non-empty result.
    ''' </summary>
    Private Function UpdateEWaybillNo() As String
        Try
            Dim fromGstin As String
            Dim ServiceResult As String = ""

            ' Fresh recordsets go into the shared fields because UpdatePayload reads rsSetup and
            ' rsInvoice directly.
            rsSetup = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsInvoice = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsWriteBack = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsGstin = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim Sqlstring1 As String = ""
            Dim Sqlstring2 As String = ""


            Sqlstring1 = "select c.GSTRegnNo 'from_gstin' from OINV a inner join INV1 b on a.docentry=b.docentry inner join OLCT c on c.Code=b.LocCode inner join Crd1 d on d.CardCode=a.CardCode and a.ShipToCode=d.Address     where a.doctotal>=50000  and a.docentry in (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc) and d.AdresType ='S'"
            rsGstin.DoQuery(Sqlstring1)
            ' The first row's GSTIN picks the setup row, as in generation.
            fromGstin = rsGstin.Fields.Item(0).Value

            ' This setup query has no doc_cat column. UpdatePayload reads only bp_id from rsSetup,
            ' so it does not need one.
            Sqlstring2 = "select  top 1  u_bp_id  as bp_id, U_batch_id  as batch_id, U_doc_source  as doc_source, U_dl_key_act as dl_key_act, u_gstin as gstin,U_EWLUrl as 'LoginURL',U_EWUName,U_EWPWD,U_EWAUName,U_EWAUPWD,U_EWUUrl from [dbo].[@jalbenex_webserSetup] where u_gstin='" & SqlEscape(fromGstin) & "'"
            rsSetup.DoQuery(Sqlstring2)
            If rsSetup.RecordCount > 0 Then
                Dim sql As String
                ' Compared with the generation query, trans_mode here is empty and trans_name and
                ' trans_id come from the invoice's transporter fields. UpdatePayload reads only
                ' vehicle_no, from_tdr_name, from_state_code, U_WayBillNo and U_URsnCode from the
                ' first row.
                sql = "Select 1 'sub_suply_typ','INV' 'doc_typ',a.docnum  'doc_no',CONVERT(VARCHAR(10), a.Docdate, 105) 'doc_dt',c.GSTRegnNo 'from_gstin',cast(c.Location as varchar(100)) 'from_tdr_name',cast(ISNULL(cast(c.Street as varchar(100)),'')+' ,'+ISNULL(cast(c.Block as varchar(100)),'')+' ,'+ISNULL(cast(c.Building as varchar(250)),'') as varchar(120)) 'from_addr1',cast(ISNULL(cast(c.Street as varchar(100)),'')+' ,'+ISNULL(cast(c.Block as varchar(100)),'')+' ,'+ISNULL(cast(c.Building as varchar(250)),'') as varchar(120)) 'from_addr2',cast(c.Location as varchar(50)) 'from_place',isnull(c.ZipCode,'')  'from_pincode',(select GSTCode  from OCST where Code=c.State and GSTCode IS not NUll) 'from_state_code',(select GSTCode  from OCST where Code=c.State and GSTCode IS not NUll) 'bill_from_state_code',isnull(d.GSTRegnNo,'URP') 'to_gstin',cast(a.CardName as varchar(100)) 'to_tdr_name',cast(ISNULL(cast(d.Address as varchar(100)),'')+' ,'+ISNULL(cast(d.Address2 as varchar(100)),'')+' ,'+ISNULL(cast(d.Address3 as varchar(250)),'')+' ,'+ISNULL(cast(d.Street as varchar(250)),'')+' ,'+ISNULL(cast(d.Block as varchar(250)),'')+' ,'+ISNULL(cast(d.City as varchar(250)),'') as varchar(120)) 'to_addr1',cast(ISNULL(cast(d.Address as varchar(100)),'')+' ,'+ISNULL(cast(d.Address2 as varchar(100)),'')+' ,'+ISNULL(cast(d.Address3 as varchar(250)),'')+' ,'+ISNULL(cast(d.Street as varchar(250)),'')+' ,'+ISNULL(cast(d.Block as varchar(250)),'')+' ,'+ISNULL(cast(d.City as varchar(250)),'') as varchar(120)) 'to_addr2',cast((select Name  from OCST where Code=d.State and GSTCode IS not NUll) as varchar(50)) 'to_place',isnull(d.ZipCode,'') 'to_pincode',(select GSTCode  from OCST where Code=d.State and GSTCode IS not NUll) 'to_state_code',(select GSTCode  from OCST where Code=d.State and GSTCode IS not NUll) 'bill_to_state_code',a.DocTotal 'val','' 'trans_mode','' 'trans_dist',cast(a.U_TransporterName as varchar(100))    'trans_name',a.U_TransCode 'trans_id','' 'trans_doc_no','' 'trans_doc_dt',a.U_VehicleNo 'vehicle_no','' 'erp_ref_id','' 'item_no',cast(b.Dscription as varchar(100)) 'product_name',cast(b.Dscription as varchar(100)) 'desc',(select ChapterID  from OCHP where AbsEntry=(select ChapterID  from OITM where ItemCode=b.ItemCode)) 'hsn_sc',b.Quantity 'qty',(select SalUnitMsr from OITM where itemcode=b.Itemcode) 'uqc',case when b.taxcode='IGST0' then '0' when b.taxcode='SIGST12' then '12' when b.taxcode='SIGST18' then '18' when b.taxcode='SIGST-AP' then '28'  else '0' end  'irt',case when b.taxcode='GST0' then '0' when b.taxcode='ISDGST18' then '9' when b.taxcode='S_GST18' then '9' when b.taxcode='SGST18.2' then '9' when b.taxcode='SGST-AP' then '14' when b.taxcode='SGST-TN' then '14'  when b.taxcode='SGST-TS' then '14'   when b.taxcode='AGST28TS' then '14' else '0' end 'crt',case when b.taxcode='GST0' then '0' when b.taxcode='ISDGST18' then '9' when b.taxcode='S_GST18' then '9' when b.taxcode='SGST18.2' then '9' when b.taxcode='SGST-AP' then '14' when b.taxcode='SGST-TN' then '14'  when b.taxcode='SGST-TS' then '14'   when b.taxcode='AGST28TS' then '14' else '0' end 'srt','0.00' 'csrt',cast(b.Vatsum as decimal(19,2)) 'taxval','0.00' 'cess_non_advol_value','0.00' 'sum_camt','0.00' 'sum_samt','0.00' 'sum_iamt','0.00' 'sum_csamt','' 'description','0.00' 'cess_non_advol_value','O' 'suply_typ','' 'erp_ref_addr','' 'transaction_type',c.GSTRegnNo 'dispatch_from_gstn',cast(c.Location as varchar(100)) 'dispatch_from_trade_name',d.GSTRegnNo 'ship_to_gstn',cast(a.CardName as varchar(100)) 'ship_to_trade_name','0.00' 'other_value','0.00' 'sum_cess_non_advol_value',isnull(U_WayBillNo,'') 'U_WayBillNo',CANCELED,U_CStatus,U_URsnCode,Comments,a.CreateDate  from OINV a inner join INV1 b on a.docentry=b.docentry inner join OLCT c on c.Code=b.LocCode inner join Crd1 d on d.CardCode=a.CardCode and a.ShipToCode=d.Address     where a.doctotal>=50000  and a.docentry in (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc) and d.AdresType ='S'"
                ' rsInvoice is left on its first row, and UpdatePayload reads only that row.
                rsInvoice.DoQuery(sql)
                If rsInvoice.RecordCount > 0 Then


                    ' The action URL comes from U_EWUUrl, which only this setup query selects.
                    ServiceResult = Update(rsSetup.Fields.Item("LoginURL").Value, rsSetup.Fields.Item("U_EWUName").Value, rsSetup.Fields.Item("U_EWPWD").Value, rsSetup.Fields.Item("U_EWAUName").Value, rsSetup.Fields.Item("U_EWAUPWD").Value, rsSetup.Fields.Item("U_EWUUrl").Value)

                    ' The status stored on the invoice has the "EwayBilU:" prefix removed. The
                    ' value returned to the caller still carries it.
                    rsWriteBack.DoQuery("update OINV set U_CStatus='" & SqlEscape(ServiceResult.Replace("EwayBilU:", "")) & "' where  DocEntry in  (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc)")


                End If

            End If
            ''clear object recordsets
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsSetup)
            ' The write-back has already run, so the recordsets can be released before the result
            ' is returned.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsWriteBack)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsInvoice)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsGstin)

            ' This is "" when no setup row or no invoice row is found. The caller then shows no
            ' status.
            UpdateEWaybillNo = ServiceResult


        Catch ex As Exception
            ' Exception text becomes both the stored status and the return value.
            RESULT = ex.Message.Trim
            ' Errors go to U_CStatus, the same field that holds service replies.
            rsWriteBack.DoQuery("update OINV set U_CStatus='" & SqlEscape(RESULT) & "' where  DocEntry in  (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc)")

            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsSetup)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsWriteBack)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsInvoice)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsGstin)
            ' Returning the exception text lets the button handler show it on the status bar.
            UpdateEWaybillNo = RESULT

        End Try

    End Function

    ''' <summary>
    ''' Handles the cancel button after the age check. It follows the same sequence as
    ''' UpdateEWaybillNo, but uses the cancel URL and an invoice query that requires the document to
    ''' be cancelled in the ERP. The reply, with "EwayBilC:" removed, is stored in U_CStatus. It
    ''' returns the raw reply, "" when nothing matched, or exception text.
    ''' </summary>
    Private Function CancelEWaybillNo() As String
        Try
            Dim fromGstin As String
            Dim ServiceResult As String = ""

            ' Fresh recordsets go into the shared fields for CancelPayload to read.
            rsSetup = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsInvoice = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsWriteBack = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsGstin = SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim Sqlstring1 As String = ""
            Dim Sqlstring2 As String = ""


            Sqlstring1 = "select c.GSTRegnNo 'from_gstin' from OINV a inner join INV1 b on a.docentry=b.docentry inner join OLCT c on c.Code=b.LocCode inner join Crd1 d on d.CardCode=a.CardCode and a.ShipToCode=d.Address     where a.doctotal>=50000  and a.docentry in (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc) and d.AdresType ='S'"
            rsGstin.DoQuery(Sqlstring1)
            ' The location GSTIN from the first line row selects which setup row's cancel
            ' credentials and URL are used.
            fromGstin = rsGstin.Fields.Item(0).Value

            ' This setup query differs from the update one only in selecting U_EWCUrl as the
            ' action URL.
            Sqlstring2 = "select  top 1  u_bp_id  as bp_id, U_batch_id  as batch_id, U_doc_source  as doc_source, U_dl_key_act as dl_key_act, u_gstin as gstin,U_EWLUrl as 'LoginURL',U_EWUName,U_EWPWD,U_EWAUName,U_EWAUPWD,U_EWCUrl from [dbo].[@jalbenex_webserSetup] where u_gstin='" & SqlEscape(fromGstin) & "'"
            rsSetup.DoQuery(Sqlstring2)
            If rsSetup.RecordCount > 0 Then
                Dim sql As String
                ' This query also requires a.CANCELED='Y'. A cancel request is therefore sent only
                ' after the invoice itself is cancelled in the ERP; otherwise rsInvoice is empty,
                ' nothing is sent and the function returns "".
                sql = "Select 1 'sub_suply_typ','INV' 'doc_typ',a.docnum  'doc_no',CONVERT(VARCHAR(10), a.Docdate, 105) 'doc_dt',c.GSTRegnNo 'from_gstin',cast(c.Location as varchar(100)) 'from_tdr_name',cast(ISNULL(cast(c.Street as varchar(100)),'')+' ,'+ISNULL(cast(c.Block as varchar(100)),'')+' ,'+ISNULL(cast(c.Building as varchar(250)),'') as varchar(120)) 'from_addr1',cast(ISNULL(cast(c.Street as varchar(100)),'')+' ,'+ISNULL(cast(c.Block as varchar(100)),'')+' ,'+ISNULL(cast(c.Building as varchar(250)),'') as varchar(120)) 'from_addr2',cast(c.Location as varchar(50)) 'from_place',isnull(c.ZipCode,'')  'from_pincode',(select GSTCode  from OCST where Code=c.State and GSTCode IS not NUll) 'from_state_code',(select GSTCode  from OCST where Code=c.State and GSTCode IS not NUll) 'bill_from_state_code',isnull(d.GSTRegnNo,'URP') 'to_gstin',cast(a.CardName as varchar(100)) 'to_tdr_name',cast(ISNULL(cast(d.Address as varchar(100)),'')+' ,'+ISNULL(cast(d.Address2 as varchar(100)),'')+' ,'+ISNULL(cast(d.Address3 as varchar(250)),'')+' ,'+ISNULL(cast(d.Street as varchar(250)),'')+' ,'+ISNULL(cast(d.Block as varchar(250)),'')+' ,'+ISNULL(cast(d.City as varchar(250)),'') as varchar(120)) 'to_addr1',cast(ISNULL(cast(d.Address as varchar(100)),'')+' ,'+ISNULL(cast(d.Address2 as varchar(100)),'')+' ,'+ISNULL(cast(d.Address3 as varchar(250)),'')+' ,'+ISNULL(cast(d.Street as varchar(250)),'')+' ,'+ISNULL(cast(d.Block as varchar(250)),'')+' ,'+ISNULL(cast(d.City as varchar(250)),'') as varchar(120)) 'to_addr2',cast((select Name  from OCST where Code=d.State and GSTCode IS not NUll) as varchar(50)) 'to_place',isnull(d.ZipCode,'') 'to_pincode',(select GSTCode  from OCST where Code=d.State and GSTCode IS not NUll) 'to_state_code',(select GSTCode  from OCST where Code=d.State and GSTCode IS not NUll) 'bill_to_state_code',a.DocTotal 'val','' 'trans_mode','' 'trans_dist',cast(a.U_TransporterName as varchar(100))    'trans_name',a.U_TransCode 'trans_id','' 'trans_doc_no','' 'trans_doc_dt',a.U_VehicleNo 'vehicle_no','' 'erp_ref_id','' 'item_no',cast(b.Dscription as varchar(100)) 'product_name',cast(b.Dscription as varchar(100)) 'desc',(select ChapterID  from OCHP where AbsEntry=(select ChapterID  from OITM where ItemCode=b.ItemCode)) 'hsn_sc',b.Quantity 'qty',(select SalUnitMsr from OITM where itemcode=b.Itemcode) 'uqc',case when b.taxcode='IGST0' then '0' when b.taxcode='SIGST12' then '12' when b.taxcode='SIGST18' then '18' when b.taxcode='SIGST-AP' then '28'  else '0' end  'irt',case when b.taxcode='GST0' then '0' when b.taxcode='ISDGST18' then '9' when b.taxcode='S_GST18' then '9' when b.taxcode='SGST18.2' then '9' when b.taxcode='SGST-AP' then '14' when b.taxcode='SGST-TN' then '14'  when b.taxcode='SGST-TS' then '14'   when b.taxcode='AGST28TS' then '14' else '0' end 'crt',case when b.taxcode='GST0' then '0' when b.taxcode='ISDGST18' then '9' when b.taxcode='S_GST18' then '9' when b.taxcode='SGST18.2' then '9' when b.taxcode='SGST-AP' then '14' when b.taxcode='SGST-TN' then '14'  when b.taxcode='SGST-TS' then '14'   when b.taxcode='AGST28TS' then '14' else '0' end 'srt','0.00' 'csrt',cast(b.Vatsum as decimal(19,2)) 'taxval','0.00' 'cess_non_advol_value','0.00' 'sum_camt','0.00' 'sum_samt','0.00' 'sum_iamt','0.00' 'sum_csamt','' 'description','0.00' 'cess_non_advol_value','O' 'suply_typ','' 'erp_ref_addr','' 'transaction_type',c.GSTRegnNo 'dispatch_from_gstn',cast(c.Location as varchar(100)) 'dispatch_from_trade_name',d.GSTRegnNo 'ship_to_gstn',cast(a.CardName as varchar(100)) 'ship_to_trade_name','0.00' 'other_value','0.00' 'sum_cess_non_advol_value',isnull(U_WayBillNo,'') 'U_WayBillNo',CANCELED,U_CStatus,U_URsnCode,Comments,a.CreateDate,a.U_RsnCode  from OINV a inner join INV1 b on a.docentry=b.docentry inner join OLCT c on c.Code=b.LocCode inner join Crd1 d on d.CardCode=a.CardCode and a.ShipToCode=d.Address      where a.doctotal>=50000 and a.CANCELED='Y' and a.docentry in (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc) and d.AdresType ='S'"
                ' This is the only invoice query that selects a.U_RsnCode, which CancelPayload
                ' reads.
                rsInvoice.DoQuery(sql)
                If rsInvoice.RecordCount > 0 Then


                    ' The action URL is taken from U_EWCUrl.
                    ServiceResult = Cancel(rsSetup.Fields.Item("LoginURL").Value, rsSetup.Fields.Item("U_EWUName").Value, rsSetup.Fields.Item("U_EWPWD").Value, rsSetup.Fields.Item("U_EWAUName").Value, rsSetup.Fields.Item("U_EWAUPWD").Value, rsSetup.Fields.Item("U_EWCUrl").Value)

                    ' The cancel reply is stored in the same U_CStatus field as update replies,
                    ' with its own prefix stripped.
                    rsWriteBack.DoQuery("update OINV set U_CStatus='" & SqlEscape(ServiceResult.Replace("EwayBilC:", "")) & "' where  DocEntry in  (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc)")


                End If

            End If
            ''clear object recordsets
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsSetup)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsWriteBack)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsInvoice)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsGstin)

            ' The reply is returned with its prefix, and the button handler shows it as it is.
            CancelEWaybillNo = ServiceResult


        Catch ex As Exception
            ' Exception text is stored in U_CStatus and returned for display, as in
            ' UpdateEWaybillNo.
            RESULT = ex.Message.Trim
            rsWriteBack.DoQuery("update OINV set U_CStatus='" & SqlEscape(RESULT) & "' where  DocEntry in  (select top 1 docentry from oinv where docnum='" & SqlEscape(DocNumber) & "' order by docentry desc)")

            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsSetup)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsWriteBack)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsInvoice)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsGstin)

            CancelEWaybillNo = RESULT

        End Try

    End Function

    ''' <summary>
    ''' Builds the generation JSON from rsSetup and every row of rsInvoice. For example, with two
    ''' rows: row 0 writes the header, opens "items": [ and writes its item followed by "},". Row 1
    ''' writes its item, then "}", "]", "}", "]", "}", which close in turn the item, the items
    ''' array, the ewbs entry, the ewbs array and the root object.
    ''' </summary>
    Private Function GeneratePayload() As String
        Dim FinalResult As String = ""
        ' Each rsInvoice row is one invoice line. The header fields are taken from rsSetup and from
        ' the first row only. Every row becomes one item, and the closing brackets are written after
        ' the last row. With no rows the result is "". The loop moves rsInvoice to its end, so any
        ' later read of rsInvoice fields needs a new query.
        For i = 0 To rsInvoice.RecordCount - 1

            ' The header and the opening brackets are written once, at the first row.
            If (i = 0) Then

                FinalResult = FinalResult & ("{") & System.Environment.NewLine
                ' These values come from the setup row. doc_cat only exists in the generation
                ' setup query.
                FinalResult = FinalResult & ("""doc_cat"": """ + rsSetup.Fields.Item("doc_cat").Value.ToString + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""bp_id"": """ + rsSetup.Fields.Item("bp_id").Value.ToString + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""batch_id"": """ + rsSetup.Fields.Item("batch_id").Value.ToString + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""doc_source"": """ + rsSetup.Fields.Item("doc_source").Value.ToString + """,") & System.Environment.NewLine
                ' dl_key_act is written without quotes, so the setup value must already be a valid
                ' JSON literal such as a number or true/false.
                FinalResult = FinalResult & ("""dl_key_act"": " + rsSetup.Fields.Item("dl_key_act").Value.ToString + ",") & System.Environment.NewLine
                FinalResult = FinalResult & ("""gstin"": """ + rsSetup.Fields.Item("gstin").Value.ToString + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""ewbs"": [") & System.Environment.NewLine
                FinalResult = FinalResult & ("{") & System.Environment.NewLine
                ' sub_suply_typ is always sent as "1". The column of that name in rsInvoice is not
                ' read here.
                FinalResult = FinalResult & ("""sub_suply_typ"": ""1"",") & System.Environment.NewLine
                ' Header values are read from row 0. The query repeats them on every row, so it
                ' does not matter which row is read.
                FinalResult = FinalResult & ("""doc_typ"": """ + rsInvoice.Fields.Item("doc_typ").Value.ToString + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""doc_no"": """ + rsInvoice.Fields.Item("doc_no").Value.ToString + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""doc_dt"": """ + rsInvoice.Fields.Item("doc_dt").Value.ToString + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""from_gstin"": """ + rsInvoice.Fields.Item("from_gstin").Value.ToString + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""from_tdr_name"": """ + rsInvoice.Fields.Item("from_tdr_name").Value.ToString + """,") & System.Environment.NewLine
                ' Commas are replaced by spaces. In the customer's name and address, backslashes and
                ' quotes are escaped too; other characters in ERP data go into the JSON unchanged.
                FinalResult = FinalResult & ("""from_addr1"": """ + rsInvoice.Fields.Item("from_addr1").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""from_addr2"": """ + rsInvoice.Fields.Item("from_addr2").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""from_place"": """ + rsInvoice.Fields.Item("from_place").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""from_pincode"": """ + rsInvoice.Fields.Item("from_pincode").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""from_state_code"": """ + rsInvoice.Fields.Item("from_state_code").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""bill_from_state_code"": """ + rsInvoice.Fields.Item("bill_from_state_code").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine

                FinalResult = FinalResult & ("""to_gstin"": """ + rsInvoice.Fields.Item("to_gstin").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                ' Backslashes are doubled before quotes are escaped, so the backslashes added for
                ' quotes are not doubled again. For example, A\B "C", D becomes A\\B \"C\"  D.
                FinalResult = FinalResult & ("""to_tdr_name"": """ + rsInvoice.Fields.Item("to_tdr_name").Value.ToString.Replace(",", " ").Replace("\", "\\").Replace("""", "\""") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""to_addr1"": """ + rsInvoice.Fields.Item("to_addr1").Value.ToString.Replace(",", " ").Replace("\", "\\").Replace("""", "\""") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""to_addr2"": """ + rsInvoice.Fields.Item("to_addr2").Value.ToString.Replace(",", " ").Replace("\", "\\").Replace("""", "\""") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""to_place"": """ + rsInvoice.Fields.Item("to_place").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""to_pincode"": """ + rsInvoice.Fields.Item("to_pincode").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""to_state_code"": """ + rsInvoice.Fields.Item("to_state_code").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""bill_to_state_code"": """ + rsInvoice.Fields.Item("bill_to_state_code").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine

                ' val is sent as a quoted string holding DocTotal's text as the recordset formats
                ' it.
                FinalResult = FinalResult & ("""val"": """ + rsInvoice.Fields.Item("val").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                ' trans_mode is the text '1' from the generation query. It is sent as a quoted
                ' string.
                FinalResult = FinalResult & ("""trans_mode"": """ + rsInvoice.Fields.Item("trans_mode").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""trans_dist"": """ + rsInvoice.Fields.Item("trans_dist").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""trans_name"": """ + rsInvoice.Fields.Item("trans_name").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""trans_id"": """ + rsInvoice.Fields.Item("trans_id").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""trans_doc_no"": """ + rsInvoice.Fields.Item("trans_doc_no").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""trans_doc_dt"": """ + rsInvoice.Fields.Item("trans_doc_dt").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""vehicle_no"": """ + rsInvoice.Fields.Item("vehicle_no").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""erp_ref_id"": """ + rsInvoice.Fields.Item("erp_ref_id").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                ' The four tax sums are sent as the number 0. The sum columns in rsInvoice are not
                ' read.
                FinalResult = FinalResult & ("""sum_camt"":0,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""sum_samt"":0,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""sum_iamt"":0,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""sum_csamt"":0,") & System.Environment.NewLine
                ' The description is a single space, not taken from data.
                FinalResult = FinalResult & ("""description"": "" "" ,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""suply_typ"":""O"",") & System.Environment.NewLine
                ' A fixed constant, sent the same for every invoice.
                FinalResult = FinalResult & ("""erp_ref_addr"":""IN76"",") & System.Environment.NewLine
                ' Sent as the number 1, not as a string.
                FinalResult = FinalResult & ("""transaction_type"":1,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""dispatch_from_gstn"": """ + rsInvoice.Fields.Item("dispatch_from_gstn").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""ship_to_gstn"": """ + rsInvoice.Fields.Item("ship_to_gstn").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                ' The ship-to name gets the same backslash and quote escaping as the customer
                ' name.
                FinalResult = FinalResult & ("""ship_to_trade_name"": """ + rsInvoice.Fields.Item("ship_to_trade_name").Value.ToString.Replace(",", " ").Replace("\", "\\").Replace("""", "\""") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""other_value"": """ + rsInvoice.Fields.Item("other_value").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
                FinalResult = FinalResult & ("""sum_cess_non_advol_value"": 0,") & System.Environment.NewLine

                ' The items array is opened once. Each row, including row 0, adds one object to it
                ' below.
                FinalResult = FinalResult & ("""items"": [") & System.Environment.NewLine

            End If
            ' Every row, including the first, adds one item object.
            FinalResult = FinalResult & ("{") & System.Environment.NewLine
            ' item_no is the empty string from the query, so every item is sent with an empty
            ' item_no.
            FinalResult = FinalResult & ("""item_no"": """ + rsInvoice.Fields.Item("item_no").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""product_name"": """ + rsInvoice.Fields.Item("product_name").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""desc"": """ + rsInvoice.Fields.Item("desc").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
            ' Dots are removed from the HSN code, so a chapter ID like 8471.30 is sent as 847130.
            FinalResult = FinalResult & ("""hsn_sc"": """ + rsInvoice.Fields.Item("hsn_sc").Value.ToString.Replace(".", "") + """,") & System.Environment.NewLine
            ' Quantity is sent as quoted text in the recordset's formatting.
            FinalResult = FinalResult & ("""qty"": """ + rsInvoice.Fields.Item("qty").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""uqc"": """ + rsInvoice.Fields.Item("uqc").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
            ' irt, crt and srt are the rate texts mapped from the line's tax code by the query's
            ' CASE expressions.
            FinalResult = FinalResult & ("""irt"": """ + rsInvoice.Fields.Item("irt").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""crt"": """ + rsInvoice.Fields.Item("crt").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""srt"": """ + rsInvoice.Fields.Item("srt").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
            FinalResult = FinalResult & ("""csrt"": """ + rsInvoice.Fields.Item("csrt").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
            ' The JSON key is txval, while the query column is taxval. The value is the line's
            ' VatSum cast to two decimals.
            FinalResult = FinalResult & ("""txval"": """ + rsInvoice.Fields.Item("taxval").Value.ToString.Replace(",", " ") + """,") & System.Environment.NewLine
            ' This is the last member of the item, with no trailing comma.
            FinalResult = FinalResult & ("""cess_non_advol_value"": """ + rsInvoice.Fields.Item("cess_non_advol_value").Value.ToString.Replace(",", " ") + """") & System.Environment.NewLine

            ' At the last row the item and all enclosing structures are closed. With a single row,
            ' this branch runs at i = 0, right after the header.
            If i = (rsInvoice.RecordCount - 1) Then
                FinalResult = FinalResult & ("}") & System.Environment.NewLine
                FinalResult = FinalResult & ("]") & System.Environment.NewLine
                FinalResult = FinalResult & ("}") & System.Environment.NewLine

                FinalResult = FinalResult & ("]") & System.Environment.NewLine
                FinalResult = FinalResult & ("}") & System.Environment.NewLine


            Else
                ' Items before the last one end with "}," so the next item can follow.
                FinalResult = FinalResult & ("},") & System.Environment.NewLine

            End If
            ' Moving to the next row feeds the next loop pass. After the loop, rsInvoice is past
            ' its last row.
            rsInvoice.MoveNext()
        Next
        Return FinalResult
    End Function

    ''' <summary>
    ''' Chooses a payload builder by its one-letter code. Every builder reads the shared recordsets,
    ''' so calling this outside GenerateEWaybillNo, UpdateEWaybillNo or CancelEWaybillNo finds them
    ''' unset or released.
    ''' </summary>
    Public Function jsonresult(ByVal Type As String) As String

        ' Any Type other than "A" or "U" builds the cancel payload.
        If Type = "A" Then
            jsonresult = GeneratePayload()
        ElseIf Type = "U" Then
            jsonresult = UpdatePayload()
        Else
            jsonresult = CancelPayload()
        End If

    End Function

    ''' <summary>
    ''' Form-data events: after a successful add it runs generation if the user agreed, and after a
    ''' data load it sets which added button is visible. Exceptions are shown in a message box and
    ''' BubbleEvent is left unchanged.
    ''' </summary>
    Public Overrides Sub HANDLE_FORMDATA_EVENTS(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Try
            With BusinessObjectInfo
                Select Case .EventType
                    Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD
                        ' Generation runs only after the add has succeeded. It relies on
                        ' EWBillFlag and DocNumber set in the before-action press of button 1.
                        If .EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD And .ActionSuccess Then
                            ' EWBillFlag is "Y" only if the user answered "Yes" during the press
                            ' that added this invoice, because every press of button 1 resets it
                            ' to "N" first.
                            If EWBillFlag = "Y" Then
                                Dim EWaybillflag As Boolean
                                ' GenerateEWaybillNo queries by DocNumber, the value captured from
                                ' item 8 before the add.
                                EWaybillflag = GenerateEWaybillNo()
                                If EWaybillflag = True Then
                                    ' This status-bar message follows the message box that
                                    ' GenerateEWaybillNo has already shown.
                                    SBO_Application.StatusBar.SetText("E-Waybill Generated Successfully", SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

                                Else
                                    ' False covers refusals from the service, missing setup or
                                    ' invoice rows, and exceptions alike, so this message does not
                                    ' tell them apart.
                                    SBO_Application.StatusBar.SetText("There is a problem in E-Waybill Generation Due to service!!", SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)

                                End If
                            End If
                        End If
                    ' Data load runs when an existing invoice is brought into the form, so the
                    ' buttons match the loaded document before any activation.
                    Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD

                        ' This must match the visibility rules in the form-activate handler.
                        If (m_SBO_Form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or m_SBO_Form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE) Then
                            ' An empty total leaves both buttons as they are, as in the activate
                            ' handler.
                            If FormText("29").Value.Replace("INR", "").Trim <> "" Then
                                ' The trimmed text is converted to a number for this comparison.
                                ' For example, "60000.00" counts as 60000.
                                If FormText("29").Value.Replace("INR", "").Trim >= 50000 Then
                                    ' Series "4" shows only Cancel EWB.
                                    If FormCombo("81").Value.Trim = "4" Then ''Credit Note

                                        If FormItem("EWAYC").Visible = False Then
                                            FormItem("EWAYC").Visible = True
                                        End If

                                        If FormItem("EWAYU").Visible = True Then
                                            FormItem("EWAYU").Visible = False
                                        End If
                                    Else
                                        ' Other series with a total of 50000 or more show only
                                        ' Update EWB.
                                        If FormItem("EWAYU").Visible = False Then
                                            FormItem("EWAYU").Visible = True
                                        End If
                                        If FormItem("EWAYC").Visible = True Then
                                            FormItem("EWAYC").Visible = False
                                        End If
                                    End If

                                Else
                                    ' Totals below 50000 hide both buttons.
                                    If FormItem("EWAYU").Visible = True Then
                                        FormItem("EWAYU").Visible = False
                                    End If
                                    If FormItem("EWAYC").Visible = True Then
                                        FormItem("EWAYC").Visible = False
                                    End If
                                End If


                            End If
                        End If

                End Select

            End With

        Catch ex As Exception
            ' Errors here are shown with a Windows message box, not through the platform's
            ' MessageBox.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Menu events are not handled, and BubbleEvent keeps its incoming value.
    ''' </summary>
    Public Overrides Sub HANDLE_MENU_EVENTS(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

    End Sub

    ''' <summary>
    ''' No value is assigned, so the function returns False, the default Boolean.
    ''' </summary>
    Public Overrides Function ModalFormEventAllowed(ByRef pVal As SAPbouiCOM.MenuEvent) As Boolean

    End Function

    ''' <summary>
    ''' Status-bar events are ignored.
    ''' </summary>
    Public Overrides Sub SBO_Application_StatusBarEvent(Text As String, MessageType As SAPbouiCOM.BoStatusBarMessageType)

    End Sub

    ''' <summary>
    ''' This doubles single quotes so that values can sit inside '...' in SQL text. For example, A'B
    ''' becomes A''B, and Nothing becomes "".
    ''' </summary>
    Private Function SqlEscape(ByVal value As String) As String
        If value Is Nothing Then Return ""
        ' Every value spliced into this class's SQL goes through here: DocNumber, fromGstin, the
        ' service replies and exception text.
        Return value.Replace("'", "''")
    End Function
End Class
