' Plain property classes that nest into a single tree for a cancel request and its response.
' cancelRootObject holds a status code and a cancelResponseObject. That response carries a list of
' cancelEwbDocDetail entries plus the cancelPayloadObj that was sent. The classes hold values only
' and contain no logic.
Imports System.Collections.Generic
''' <summary>
''' Every field is a String, dates included, so this class does no date or number conversion.
''' </summary>
Public Class cancelEwbDocDetail
    Property ewbNo As String
    Property ewbId As String
    Property status As String
    Property dt As String
    Property aspId As String
    Property docId As String
    Property validUpto As String
    Property rsnCd As String
    Property rmrk As String
End Class


''' <summary>
''' transMode and rsnCode are Integer while all other codes are String; docNums is List(Of Object),
''' so its elements can be of mixed types.
''' </summary>
Public Class cancelPayloadObj
    Property bpId As String
    Property action As String
    Property frmPlace As String
    Property frmStateCd As String
    Property transId As String
    Property transMode As Integer
    Property dist As String
    Property transName As String
    Property transDocNo As String
    Property transDocDt As String
    Property vehicleNo As String
    Property rsnCode As Integer
    Property rmrk As String
    Property ewbs As List(Of String)
    Property docNums As List(Of Object)
    Property ftp As Boolean
    Property live As Boolean
End Class

Public Class cancelResponseObject
    Property action As String
    Property bpId As String
    Property ewbDocDetails As List(Of cancelEwbDocDetail)
    Property payloadObj As cancelPayloadObj
End Class

Public Class cancelRootObject
    Property statusCd As Integer
    Property responseObject As cancelResponseObject
End Class
