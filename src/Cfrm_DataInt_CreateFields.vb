' Creates five configuration fields behind a progress bar. Create builds a non-cancelable bar with
' a maximum of 500, stores it in PrgBar and calls AddFields. AddFields reads and writes that bar,
' so it depends on Create having set it first. AddFields works through five numbered field slots
' in a fixed order. For each slot it fetches a fresh field metadata object and adds the field only
' when the slot is empty. Create shows the success message only when AddFields returns True;
' otherwise it stops and releases the bar without a message, because AddFields has already
' reported the error.
Imports Integration_AddonBase

''' <summary>
''' Adds five user fields to the user table JALBENEX_INTCONFIG. That table must already exist, so run
''' this after the table step.
''' </summary>
Public Class Cfrm_DataInt_CreateFields

    ''' <summary>
    ''' Parent add-on that supplies both the UI application (progress bar, message boxes, status
    ''' bar) and the company connection used to get the metadata objects.
    ''' </summary>
    Private muc_ParentAddon As SBO_AddOn
    ''' <summary>
    ''' Filled by GetLastError after a failed Add; only the number goes to the status bar, while the
    ''' text in mst_ErrMsg is kept but not displayed.
    ''' </summary>
    Private min_ErrNumber As Integer
    Private mst_ErrMsg As String
    ''' <summary>
    ''' Counts the fields actually added in the current AddFields run; it is reset to 0 at the start
    ''' of that run and drives the progress bar value.
    ''' </summary>
    Public i As Integer
    Public flage As Integer
    Private rstb As SAPbobsCOM.Recordset

    Sub New(ByRef puc_ParentAddon As SBO_AddOn)

        muc_ParentAddon = puc_ParentAddon
    End Sub
    ''' <summary>
    ''' On a False result the bar is stopped and released before leaving, so the status bar does not
    ''' keep a running progress indicator.
    ''' </summary>
    Public Sub Create()
        Try

            PrgBar = muc_ParentAddon.SBO_Application.StatusBar.CreateProgressBar("Creating Fields....", 500, False)
            PrgBar.Value = 0

            If AddFields = False Then
                PrgBar.Stop()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(PrgBar)
                Exit Sub
            End If
            PrgBar.Stop()
            muc_ParentAddon.SBO_Application.MessageBox("Fields Are Added", 1, "Ok", "", "")
            System.Runtime.InteropServices.Marshal.ReleaseComObject(PrgBar)
        Catch ex As Exception
            muc_ParentAddon.SBO_Application.MessageBox(ex.Message, 1, "Ok", "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Shared between Create and AddFields: Create assigns it before the call, and AddFields only
    ''' writes its Text and Value.
    ''' </summary>
    Private PrgBar As SAPbouiCOM.ProgressBar
    ''' <summary>
    ''' Returns True only when each of the five slots either already exists or is added
    ''' successfully. The first failed Add returns False at once and skips the later slots; existing
    ''' slots are skipped, so running it again picks up only the missing fields.
    ''' </summary>
    Private Function AddFields() As Boolean

        Dim objUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Try
            PrgBar.Text = "Creating Fields....."
            i = 0
            ' The lookup passes the "@"-prefixed table name and a numeric field ID, while a new
            ' field names its table without the prefix. The ID from 0 to 4 decides whether a step
            ' runs, so any existing field in that slot skips the add, whatever its name.
            objUserFieldsMD = muc_ParentAddon.SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If Not objUserFieldsMD.GetByKey("@JALBENEX_INTCONFIG", 0) Then
                i = i + 1
                ' Progress is the count of added fields plus one, so the first field added sets
                ' the bar to 2 out of 500.
                PrgBar.Value = i + 1
                objUserFieldsMD.Description = "Project"
                objUserFieldsMD.Name = "NCLProj"
                objUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                objUserFieldsMD.TableName = "JALBENEX_INTCONFIG"
                ' Size is the column length for alpha fields: 75 here, 50 for the SQL Server
                ' version, and 100 for location and project version; the date field sets none.
                objUserFieldsMD.Size = 75
                If objUserFieldsMD.Add <> 0 Then

                    ' The failed field object is not released on this path; the Finally block
                    ' takes care of it once AddFields returns False.
                    muc_ParentAddon.SBO_Company.GetLastError(min_ErrNumber, mst_ErrMsg)
                    muc_ParentAddon.SBO_Application.StatusBar.SetText("Error Adding Field Project in Master Data " & min_ErrNumber, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    AddFields = False
                    Exit Function
                End If
            End If


            ' Each step releases the previous metadata object before fetching a new one, so every
            ' field starts from an unfilled object and only one object is held at a time.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objUserFieldsMD)
            objUserFieldsMD = muc_ParentAddon.SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If Not objUserFieldsMD.GetByKey("@JALBENEX_INTCONFIG", 1) Then
                i = i + 1
                PrgBar.Value = i + 1
                objUserFieldsMD.Description = "SqlServer Version"
                objUserFieldsMD.Name = "NCLSqlV"
                objUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                objUserFieldsMD.TableName = "JALBENEX_INTCONFIG"
                objUserFieldsMD.Size = 50
                If objUserFieldsMD.Add <> 0 Then

                    muc_ParentAddon.SBO_Company.GetLastError(min_ErrNumber, mst_ErrMsg)
                    muc_ParentAddon.SBO_Application.StatusBar.SetText("Error Adding Field Version in Master Data  " & min_ErrNumber, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    AddFields = False
                    Exit Function
                End If
            End If



            System.Runtime.InteropServices.Marshal.ReleaseComObject(objUserFieldsMD)

            objUserFieldsMD = muc_ParentAddon.SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If Not objUserFieldsMD.GetByKey("@JALBENEX_INTCONFIG", 2) Then
                i = i + 1
                ' Because i counts only fields actually added, if slots 0 and 1 already exist, i
                ' is still 0 on entry here and this step sets the bar to 2.
                PrgBar.Value = i + 1
                objUserFieldsMD.Description = "Installation Date"
                objUserFieldsMD.Name = "NCLIstd"
                objUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Date
                objUserFieldsMD.TableName = "JALBENEX_INTCONFIG"
                If objUserFieldsMD.Add <> 0 Then

                    muc_ParentAddon.SBO_Company.GetLastError(min_ErrNumber, mst_ErrMsg)
                    muc_ParentAddon.SBO_Application.StatusBar.SetText("Error Adding Field InstallationDate in Master Data  " & min_ErrNumber, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    AddFields = False
                    Exit Function
                End If
            End If

            System.Runtime.InteropServices.Marshal.ReleaseComObject(objUserFieldsMD)
            objUserFieldsMD = muc_ParentAddon.SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If Not objUserFieldsMD.GetByKey("@JALBENEX_INTCONFIG", 3) Then
                i = i + 1
                PrgBar.Value = i + 1
                objUserFieldsMD.Description = "Location"
                objUserFieldsMD.Name = "NCLLoc"
                objUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                objUserFieldsMD.TableName = "JALBENEX_INTCONFIG"
                objUserFieldsMD.Size = 100
                If objUserFieldsMD.Add <> 0 Then

                    muc_ParentAddon.SBO_Company.GetLastError(min_ErrNumber, mst_ErrMsg)
                    muc_ParentAddon.SBO_Application.StatusBar.SetText("Error Adding Field Location in Master Data  " & min_ErrNumber, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    AddFields = False
                    Exit Function
                End If
            End If

            System.Runtime.InteropServices.Marshal.ReleaseComObject(objUserFieldsMD)
            objUserFieldsMD = muc_ParentAddon.SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If Not objUserFieldsMD.GetByKey("@JALBENEX_INTCONFIG", 4) Then
                i = i + 1
                PrgBar.Value = i + 1
                objUserFieldsMD.Description = "Project Version"
                objUserFieldsMD.Name = "NclPVer"
                objUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                objUserFieldsMD.TableName = "JALBENEX_INTCONFIG"
                objUserFieldsMD.Size = 100
                If objUserFieldsMD.Add <> 0 Then

                    muc_ParentAddon.SBO_Company.GetLastError(min_ErrNumber, mst_ErrMsg)
                    muc_ParentAddon.SBO_Application.StatusBar.SetText("Error Adding Field ProjectVersion in Master Data  " & min_ErrNumber, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    AddFields = False
                    Exit Function
                End If
            End If

            System.Runtime.InteropServices.Marshal.ReleaseComObject(objUserFieldsMD)


            ' Reached only when all five steps pass. Setting True here also tells Finally that the
            ' last object was already released above.
            AddFields = True
        Catch exc As System.Data.SqlClient.SqlException
            ' A SqlException is shown in a message box and any other exception goes to the status
            ' bar. Either way AddFields keeps its default False, so Create skips the success
            ' message.
            muc_ParentAddon.SBO_Application.MessageBox(exc.Message, 1, "Ok", "", "")
        Catch ex As Exception
            muc_ParentAddon.SBO_Application.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Finally
            ' A failed Add or an exception leaves the last metadata object alive; it is released
            ' here, as only one may be alive.
            If Not AddFields AndAlso Not IsNothing(objUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objUserFieldsMD)
        End Try
    End Function

End Class
