' Sends POST requests to remote services and turns each reply into a short prefixed status string.
' GetDataFromService pulls the first value out of a reply by plain string splitting. The three
' other functions post a JSON body, deserialize the reply into a matching root type, and read only
' the first entry of one result list. Each of those three stores the raw reply in dataString and
' sets RESULT, whose value they return. On an exception they return "Error Message:" plus at most
' 200 characters of the message.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Net

Imports Newtonsoft.Json
Public Class EwaybillClient
    ''' <summary>
    ''' Holds the raw reply of the latest generate, update or cancel call and is overwritten by each
    ''' one, so it must be read before the next call.
    ''' </summary>
    Public dataString As String
    ''' <summary>
    ''' Posts with no body. The code value follows "Basic " in the Authorization header as given, so
    ''' it must already be in header form. A failed request returns an empty string because the
    ''' Catch is empty.
    ''' </summary>
    Function GetDataFromService(ByVal code As String, ByVal path As String, ByVal username As String, ByVal password As String) As String
        Dim final_val As String = ""
        Dim data As String = ""
        Dim finalvalue() As String
        Dim finalvalue2() As String
        Try


            Dim request_url As String = path
            Dim request As WebRequest = WebRequest.Create(request_url)

            request.Credentials = New System.Net.NetworkCredential(username, password)
            request.Method = "POST"
            Dim authinfo As String = "Basic " + code
            request.Headers.Add(HttpRequestHeader.Authorization, authinfo)
            request.ContentType = "application/x-www-form-urlencoded"

            Dim response As HttpWebResponse = request.GetResponse()

            Dim dataStream As Stream = response.GetResponseStream()

            Dim sr As New StreamReader(dataStream)

            data = sr.ReadToEnd()

            response.Close()
            ' The split is textual, not JSON-aware, so a first value containing a comma or colon
            ' is cut short. If the first comma piece has no colon, finalvalue2(1) throws and the
            ' Catch falls through to return final_val, which still holds that raw piece.
            If data.Length > 0 Then
                data = data.Trim("}"c)
                finalvalue = data.Split(",")
                final_val = finalvalue(0)
                finalvalue2 = final_val.Split(":")
                ' Only the value of the first key in the reply is kept, with its quotes stripped:
                ' {"token":"abc"} trims to {"token":"abc", splits to "abc", giving abc.
                final_val = finalvalue2(1).Trim(Chr(34))
            End If
            Return final_val

        Catch ex As Exception
        End Try
        Return final_val
    End Function
    Function generateEwaybill(ByVal strUrl As String, ByVal objtrans As String, ByVal username As String, ByVal password As String) As String
        Try
            ' Cleared first, so a reply without the expected entries returns "".
            RESULT = ""
            Dim request As WebRequest = WebRequest.Create(strUrl)

            request.Credentials = New System.Net.NetworkCredential(username, password)

            request.Method = "POST"


            request.ContentType = "application/json"

            request.Method = "POST"

            ' The body must be written, and the request stream closed when the writer is disposed,
            ' before GetResponse is called.
            Using requestWriter As New StreamWriter(request.GetRequestStream())
                requestWriter.Write(objtrans)
                requestWriter.Flush()
                requestWriter.Close()
            End Using

            Dim response As HttpWebResponse = request.GetResponse()
            Dim dataStream As Stream = response.GetResponseStream()
            Dim sr As New StreamReader(dataStream)
            dataString = sr.ReadToEnd


            Dim reply As RootObject


            reply = JsonConvert.DeserializeObject(Of RootObject)(dataString)


            If Not IsNothing(reply) Then
                ' If responseObject is null this throws, and the Catch turns it into an error
                ' string. A first success doc with ewb_no 123 gives "EwayBil:123".
                If Not IsNothing(reply.responseObject.ewb_sucs_docs) Then
                    If reply.responseObject.ewb_sucs_docs.Count > 0 Then
                        If Not IsNothing(reply.responseObject.ewb_sucs_docs(0).ewb_no) Then
                            RESULT = "EwayBil:" + reply.responseObject.ewb_sucs_docs(0).ewb_no.ToString()
                        Else
                            ' A first success doc without a number returns its errors text under
                            ' the same success prefix, so the prefix alone does not show success.
                            RESULT = "EwayBil:" + reply.responseObject.ewb_sucs_docs(0).errors.ToString()
                        End If

                    End If


                Else
                    ' The error list is read only when the success list is null, not when it is
                    ' empty.
                    If Not IsNothing(reply.responseObject.ewb_err_docs) Then
                        If reply.responseObject.ewb_err_docs.Count > 0 Then
                            ' Mid is 1-based, so this keeps the first 200 characters.
                            RESULT = "Error Message:" + Mid(reply.responseObject.ewb_err_docs(0).asp_err_msgs(0).ToString(), 1, 200)

                        End If
                    End If
                End If
            End If

            response.Close()
            Return RESULT
        Catch ex As Exception
            RESULT = ex.Message.Trim
            ' RESULT keeps the full trimmed outer message. The returned text comes from the inner
            ' exception when there is one, cut to 200 characters.
            Return "Error Message:" + Mid(If(ex.InnerException IsNot Nothing, ex.InnerException, ex).Message.ToString(), 1, 200)
        End Try

    End Function
    ''' <summary>
    ''' Works like generateEwaybill but reads vehicleUpdateDetails and returns the first entry's
    ''' statusDesc with the "EwayBilU:" prefix.
    ''' </summary>
    Function UpdateEwaybill(ByVal strUrl As String, ByVal objtrans As String, ByVal username As String, ByVal password As String) As String
        Try
            RESULT = ""
            Dim request As WebRequest = WebRequest.Create(strUrl)

            request.Credentials = New System.Net.NetworkCredential(username, password)

            request.Method = "POST"


            request.ContentType = "application/json"

            request.Method = "POST"

            Using requestWriter As New StreamWriter(request.GetRequestStream())
                requestWriter.Write(objtrans)
                requestWriter.Flush()
                requestWriter.Close()
            End Using

            Dim response As HttpWebResponse = request.GetResponse()
            Dim dataStream As Stream = response.GetResponseStream()
            Dim sr As New StreamReader(dataStream)
            dataString = sr.ReadToEnd


            Dim reply As UpdateRootObject


            reply = JsonConvert.DeserializeObject(Of UpdateRootObject)(dataString)

            If Not IsNothing(reply) Then

                If Not reply.responseObject.vehicleUpdateDetails Is Nothing Then
                    If reply.responseObject.vehicleUpdateDetails.Count > 0 Then

                        RESULT = "EwayBilU:" + reply.responseObject.vehicleUpdateDetails(0).statusDesc.ToString() + ""

                    End If
                End If
                ' The response is closed only when the reply deserialized to a non-null object.
                response.Close()
            End If

            Return RESULT
        Catch ex As Exception
            RESULT = ex.Message.Trim
            Return "Error Message:" + Mid(If(ex.InnerException IsNot Nothing, ex.InnerException, ex).Message.ToString(), 1, 200)
        End Try

    End Function

    ''' <summary>
    ''' Works like UpdateEwaybill but reads ewbDocDetails and returns the first entry's status with
    ''' the "EwayBilC:" prefix.
    ''' </summary>
    Function CancelEwaybill(ByVal strUrl As String, ByVal objtrans As String, ByVal username As String, ByVal password As String) As String
        Try
            RESULT = ""
            Dim request As WebRequest = WebRequest.Create(strUrl)

            request.Credentials = New System.Net.NetworkCredential(username, password)

            request.Method = "POST"


            request.ContentType = "application/json"

            request.Method = "POST"

            Using requestWriter As New StreamWriter(request.GetRequestStream())
                requestWriter.Write(objtrans)
                requestWriter.Flush()
                requestWriter.Close()
            End Using

            Dim response As HttpWebResponse = request.GetResponse()
            Dim dataStream As Stream = response.GetResponseStream()
            Dim sr As New StreamReader(dataStream)
            dataString = sr.ReadToEnd


            Dim reply As cancelRootObject


            reply = JsonConvert.DeserializeObject(Of cancelRootObject)(dataString)

            If Not reply Is Nothing Then
                If Not reply.responseObject.ewbDocDetails Is Nothing Then
                    If reply.responseObject.ewbDocDetails.Count > 0 Then

                        RESULT = "EwayBilC:" + reply.responseObject.ewbDocDetails(0).status.ToString + ""

                    End If
                End If
                response.Close()
            End If

            Return RESULT

        Catch ex As Exception
            RESULT = ex.Message.Trim
            ' Also reached when responseObject is null, so a malformed reply surfaces as a
            ' null-reference message.
            Return "Error Message:" + Mid(If(ex.InnerException IsNot Nothing, ex.InnerException, ex).Message.ToString(), 1, 200)
        End Try

    End Function
End Class
