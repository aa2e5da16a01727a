' Property classes for a vehicle update request and its response, shaped like the cancel classes.
' UpdateRootObject wraps a status code and an UpdateResponseObject. That response holds
' VehicleUpdateDetail entries and the UpdatePayloadObj that was sent.
Imports System.Collections.Generic

Public Class UpdatePayloadObj
    Property bpId As String
    Property action As String
    Property frmPlace As String
    Property frmStateCd As String

    Property transId As String
    Property transMode As Integer

    Property dist As String
    ''' <summary>
    ''' remDist is text, like dist, and is not present in the cancel payload.
    ''' </summary>
    Property remDist As String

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
    ''' <summary>
    ''' truckDriverNo exists only on the update payload.
    ''' </summary>
    Property truckDriverNo As String
End Class

Public Class UpdateResponseObject
    Property action As String
    Property bpId As String
    Property vehicleUpdateDetails As List(Of VehicleUpdateDetail)

    Property payloadObj As UpdatePayloadObj

End Class

Public Class UpdateRootObject
    Property statusCd As Integer
    Property responseObject As UpdateResponseObject
End Class
