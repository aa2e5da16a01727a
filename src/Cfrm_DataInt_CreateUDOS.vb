' Holds the user-defined object registration step, run behind a progress bar with a maximum of 200
' like the table and field steps. AddUDO fetches a UserObjectsMD metadata object and releases it
' at once, without setting or adding anything, then returns True. Create therefore reaches the
' success message unless an exception occurs. An exception in AddUDO is shown in a message box and
' leaves its result False. Create then stops and releases the bar without the success message.
Imports Integration_AddonBase

Public Class Cfrm_DataInt_CreateUDOS

    Private muc_ParentAddon As SBO_AddOn
    Private mst_ErrMsg As String
    Private min_ErrNumber As Integer
    Public con As SqlClient.SqlConnection

    Sub New(ByRef puc_ParentAddon As SBO_AddOn)
        muc_ParentAddon = puc_ParentAddon
    End Sub
    Public Sub Create()
        Try
            PrgBar = muc_ParentAddon.SBO_Application.StatusBar.CreateProgressBar("Creating UDO's......", 200, False)
            PrgBar.Value = 0

            If AddUDO() = False Then
                PrgBar.Stop()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(PrgBar)
                Exit Sub
            End If
            PrgBar.Stop()

            muc_ParentAddon.SBO_Application.MessageBox("Udo's are added", 1, "Ok", "", "")
            System.Runtime.InteropServices.Marshal.ReleaseComObject(PrgBar)
        Catch ex As Exception
            muc_ParentAddon.SBO_Application.MessageBox(ex.Message, 1, "Ok", "", "")

        End Try

    End Sub
    Private PrgBar As SAPbouiCOM.ProgressBar
    Private cmd As SqlClient.SqlCommand
    Private orset As SAPbobsCOM.Recordset
    Private Function AddUDO() As Boolean
        Try
            PrgBar.Text = "Creating UDO's....."
            Dim oUserObjectMD As SAPbobsCOM.UserObjectsMD


            oUserObjectMD = muc_ParentAddon.SBO_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)


            ' Released in the same step it was fetched, so no metadata object is left held when
            ' AddUDO returns.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserObjectMD)
            AddUDO = True
        Catch ex As Exception
            muc_ParentAddon.SBO_Application.MessageBox(ex.Message, 1, "Ok", "", "")

        End Try

    End Function

End Class
