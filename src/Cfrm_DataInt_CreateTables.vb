' Creates the user table JALBENEX_INTCONFIG that holds the configuration fields, behind a progress
' bar. Create builds a bar with a maximum of 200 and calls AddTables. It stops and releases the
' bar on either result, and shows the success message only when AddTables returns True. AddTables
' looks the table up by its unprefixed name and adds it only when it is absent, so running this
' step again on an existing table still reports success.
Imports Integration_AddonBase

Public Class Cfrm_DataInt_CreateTables
    Private muc_ParentAddon As SBO_AddOn
    Private mst_ErrMsg As String
    Private min_ErrNumber As Integer
    Private iRetCode As Integer
    Private lErrCode As Integer
    Private sErrMsg As String
    Sub New(ByRef puc_ParentAddon As SBO_AddOn)
        muc_ParentAddon = puc_ParentAddon
    End Sub
    Public Sub Create()
        Try

            PrgBar = muc_ParentAddon.SBO_Application.StatusBar.CreateProgressBar("Creating Tables....", 200, False)
            PrgBar.Value = 0

            If AddTables() = False Then
                PrgBar.Stop()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(PrgBar)
                Exit Sub
            End If

            PrgBar.Stop()

            muc_ParentAddon.SBO_Application.MessageBox("Tables are Added", 1, "Ok", "", "")
            System.Runtime.InteropServices.Marshal.ReleaseComObject(PrgBar)

        Catch ex As Exception
            muc_ParentAddon.SBO_Application.MessageBox(ex.Message, 1, "Ok", "", "")
        End Try
    End Sub
    Private PrgBar As SAPbouiCOM.ProgressBar
    ''' <summary>
    ''' Returns True when the table exists or was added. It returns False after a failed Add, whose
    ''' message box has already been shown, or after an exception.
    ''' </summary>
    Private Function AddTables() As Boolean
        Dim objUserTable As SAPbobsCOM.UserTablesMD
        Try

            objUserTable = muc_ParentAddon.SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

            'Create JALBENEX_INTCONFIG

            If Not objUserTable.GetByKey("JALBENEX_INTCONFIG") Then
                PrgBar.Text = "JALBENEX_INTCONFIG"
                ' The bar jumps straight to 5 of 200, and only when the table is actually being
                ' created; an existing table leaves it at 0.
                PrgBar.Value = 5

                objUserTable.TableName = "JALBENEX_INTCONFIG"
                objUserTable.TableDescription = "IntegConfigTable"
                ' bott_NoObject makes the table a plain table that is not tied to a user-defined
                ' object.
                objUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                If objUserTable.Add <> 0 Then


                    ' The first argument receives the error code and the second the message.
                    muc_ParentAddon.SBO_Company.GetLastError(min_ErrNumber, mst_ErrMsg)
                    ' The message text and the error number are joined with no separator between
                    ' them.
                    muc_ParentAddon.SBO_Application.MessageBox("Error Adding  IntConfigMasterTable " & mst_ErrMsg & min_ErrNumber, 1, "Ok", "", "")
                    AddTables = False
                    Exit Function
                End If
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objUserTable)

            AddTables = True
        Catch ex As Exception
            ' On an exception AddTables keeps its default False, so Create skips the success
            ' message and Finally releases the table object.
            muc_ParentAddon.SBO_Application.MessageBox(ex.Message, 1, "Ok", "", "")

        Finally
            ' A failed Add or an exception leaves the metadata object alive; it is released here.
            If Not AddTables AndAlso Not IsNothing(objUserTable) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objUserTable)
        End Try
    End Function

End Class
