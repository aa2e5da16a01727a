Imports SAPbobsCOM
Imports SAPbouiCOM
''' <summary>
''' Module members are shared project-wide and can be used without qualification, so every field
''' below is one process-wide value that any form or handler can read or overwrite between calls.
''' Fields start at their type defaults: False, Nothing for strings and matrices, 0 for numbers, and
''' the minimum Date.
''' </summary>
Module AddonGlobals

    Public PIAddAction As Boolean
    Public flag As Boolean
    Public CopyFromFlag As Boolean
    Public ExcValue As String
    Public strval, ItemVal, Lineval, Test_Doctype, Test, Vend, vendName As String
    Public CANval, ERUVal, GBPVal, USDVal As Double
    Public RateVal As Double
    Public Level1, PStock, YStock, Product, calc, T1, T2, TS, TS1, Factor As Double
    Public TQ, TQ1, YQty, calc1 As Double
    Public Flg As Integer, PrjFlg As Integer, StartFlg As Integer
    Public FinancePeriod As Integer
    ''' <summary>
    ''' A module-level counter is shared, so a loop that uses it while calling code that also uses
    ''' it will have its position changed.
    ''' </summary>
    Public i As Integer
    Public FolderName As String
    Public Reciepts As Double
    Public Empname As String
    ''' <summary>
    ''' Thirteen separate Double fields, value0 through value12, rather than an array, so they are
    ''' addressed individually by name.
    ''' </summary>
    Public value0, value1, value2, value3, value4, value5, value6, value7, value8, value9, value10, value11, value12 As Double
    Public Rqty1 As Double

    ''' <summary>
    ''' The Matrix fields only hold references to UI matrices obtained elsewhere and stay Nothing
    ''' until assigned.
    ''' </summary>
    Public DeliveryMatrix, GRPOMatrix, ReturnMatrix, ARMatrix, ARCMatrix, BatchMatrix As Matrix
    Public DocEntry, DocType, PDocEntry, PDocType, ItemCode, ItemDesc, Mfr, item, posd, grpobasentry As String
    'Variables for Marketing Document Serial and Batch Number Selection
    Public SMfr, SSrNo, SMVal, SDVal, SSVal, SLVal, STVal, SItem As String
    Public ItemCOdeee, ItemCo As String
    Public batchnO, BQTY As String
    Public a1, a2, a3, a4, a5, a6, a7 As String
    Public PosDate, BatchNum, FilingType, barcode22 As String
    Public BInvNO, BBaleNO, BGradatn, BGros_Qty, BW_FLAG, BR_FLAG, BW_FLG_Q, BR_FLG_Q, BGros_Amt, BMKT_DISC, BQLT_DISC, BEXS_AMT, BORD_NO As String
    Public BPONO, BCustNO, BMATGRP, BShade, BAUTOBARCODE As String
    Public starttime, starttime1, endtime, endtime1 As String
    Public VCode, TypeQ, QTypeQ, Strvj As String
    Public Requestername As String
    Public IndentStatus As String
    Public DraftMessage As String
    Public RESULT As String
    Public str1 As String
    Public Datediff As String
    Public Datediff1 As Date
    Public pha As String
    Public date1 As Date
    Public da As String
    Public lastnum As String
    Public DocNumber As String
    Public EWBillFlag As String

    ''' <summary>
    ''' Builds a compact year, month, day string from a Date with no separators.
    ''' </summary>
    Public Function convertBoneDateFormat11(ByVal dateval As Date) As String
        Dim s1 As String
        s1 = dateval.Year.ToString
        If s1 <> "" Then
            ' Month and day are zero-padded to two digits but the year is not, so month 3 and day
            ' 5 append "0305" to the year's digits, and any year below 1000 gives a shorter
            ' string.
            convertBoneDateFormat11 = dateval.Year & Format(dateval.Month, "00") & Format(dateval.Day, "00")
        Else
            convertBoneDateFormat11 = ""
        End If
    End Function


End Module
