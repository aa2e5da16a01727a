''' <summary>
''' Property-only containers with no behaviour, suited to mapping a structured status response.
''' RootObject carries a numeric status, a message code and a ResponseObject, which groups results
''' into a list of EwbSucsDoc for successful documents and a list of EwbErrDoc for failed ones.
''' VehicleUpdateDetail is not referenced by the other classes here.
''' </summary>
Public Class ResponseObject
    Public Property bp_id As String
    Public Property batch_id As String
    ''' <summary>
    ''' Both lists remain Nothing unless assigned, so callers must check before iterating.
    ''' </summary>
    Public Property ewb_sucs_docs As List(Of EwbSucsDoc)
    Public Property ewb_err_docs As List(Of EwbErrDoc)
End Class


Public Class EwbSucsDoc
    Public Property asp_id As String
    Public Property supply_type As String
    Public Property doc_no As String
    Public Property doc_dt As String
    Public Property to_gstin As String
    Public Property supply_state As String
    Public Property vehicle_no As String
    Public Property item_cnt As Integer
    Public Property ewb_no As String
    Public Property ewb_dt As String
    Public Property valid_till As String
    Public Property ewb_status As String
    ''' <summary>
    ''' Typed as Object, so any value can be stored here and callers must cast or inspect it.
    ''' </summary>
    Public Property errors As Object
    Public Property doc_id As String
    Public Property trans_distance As String
End Class


Public Class RootObject
    Public Property statusCd As Integer
    Public Property messageCd As String
    Public Property responseObject As ResponseObject
End Class

Public Class EwbErrDoc
    Public Property doc_id As String
    Public Property doc_num As String
    Public Property doc_dt As String
    ''' <summary>
    ''' One document can carry several error messages, kept in order.
    ''' </summary>
    Public Property asp_err_msgs As List(Of String)
    ''' <summary>
    ''' Untyped elements, so the contents must be cast before use.
    ''' </summary>
    Public Property ewb_dtls As List(Of Object)
End Class


Public Class VehicleUpdateDetail
    Public Property ewbNo As String
    Public Property vehicleNo As String
    Public Property fromPlace As String
    Public Property fromState As Integer
    Public Property enteredDate As String
    Public Property transMode As Integer
    Public Property transDocNo As String
    Public Property status As Integer
    Public Property statusDesc As String
    Public Property syncFlag As Boolean
    Public Property aspId As String
    Public Property docId As String
    Public Property validTill As String
    Public Property latest As Boolean
    Public Property rsnCode As Integer
    Public Property rmrk As String
End Class
