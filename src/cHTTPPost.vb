''' <summary>
''' Posts RequestString as form-urlencoded data to Url and returns the response body, or an empty
''' string on failure. Errors come back through vErrorOut. Completed is raised only after a
''' WebException. An empty Url or a successful reply returns without raising it. Other exceptions
''' reach the caller.
''' </summary>
Public Class cHTTPPost

#Region "Declarations"

Private Const DEF_TIMEOUT As Integer = 30000
Private m_RequestString As String = ""
Private m_sUrl As String
Public Event Completed(ByRef sErrorOut As String, ByRef bTimeout As Boolean)

#End Region

#Region "Property"

Public Property Url() As String
    Get
         Url = m_sUrl
    End Get
    Set(value As String)
         m_sUrl = value
    End Set
End Property

Public Property RequestString() As String
    Get
         RequestString = m_RequestString
    End Get
    Set(value As String)
         m_RequestString = value
    End Set
End Property

#End Region

#Region "Methods"

Public Function HTTPPost(ByRef vErrorOut As Object, ByRef vTimeout As Object) As String

    vTimeout = False
    vErrorOut = ""

    If m_sUrl = "" Then
        vErrorOut = "URL error"
        HTTPPost = ""
        Exit Function
    End If

    Try

        Dim hstrmReq As System.IO.Stream = Nothing
        Dim hwebreq As Net.HttpWebRequest
        hwebreq = System.Net.HttpWebRequest.Create(m_sUrl)

        Dim byPostBuf As Byte() = Nothing
        ' ASCII encoding turns non-ASCII characters into '?', so the string must already be
        ' URL-encoded.
        If Len(m_RequestString) > 0 Then byPostBuf = System.Text.Encoding.ASCII.GetBytes(m_RequestString)

        With hwebreq
           .Method = "POST"
           .ContentType = "application/x-www-form-urlencoded"
            If Len(m_RequestString) > 0 Then

                .ContentLength = byPostBuf.Length
                hstrmReq = .GetRequestStream()
                hstrmReq.Write(byPostBuf, 0, byPostBuf.Length)
                hstrmReq.Close()

            Else

                .ContentLength = 0

            End If
        End With

        Dim hwebrsp As Net.HttpWebResponse = hwebreq.GetResponse()
        ' Decodes with the system default code page rather than any charset the server sends.
        Dim hstrmResp As System.IO.StreamReader = New System.IO.StreamReader(hwebrsp.GetResponseStream, System.Text.Encoding.Default)
        Dim strData As String = hstrmResp.ReadToEnd()
        hstrmResp.Close()
        hwebrsp.Close()

        HTTPPost = strData
        Exit Function

    Catch ex As Net.WebException
        vErrorOut = "Connection error: " & ex.Message
     End Try

    ' CStr and CBool pass temporary copies, so a handler changing its ByRef arguments leaves
    ' vErrorOut and vTimeout unchanged.
    RaiseEvent Completed(CStr(vErrorOut), CBool(vTimeout))

    HTTPPost = ""

End Function

#End Region

End Class
