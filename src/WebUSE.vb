Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Public Class WebUSE

    ''' <summary>
    ''' Handlers receive the shared 1024-byte buffer and the count of valid bytes in it. The buffer
    ''' is overwritten by the next read, so handlers must copy any data they keep.
    ''' </summary>
    Public Delegate Sub GetDataEventHandler(ByVal dat() As Byte, ByVal i As Integer)
    Public Event GetData As GetDataEventHandler
    ''' <summary>
    ''' Sends one request and returns the response body. For POST, reqByte takes precedence over
    ''' reqStr. When dodown is True the body is streamed to GetData handlers and suStr is left
    ''' unchanged. Returns Nothing on any request failure or on a method other than GET or POST.
    ''' Cookies the server sets are added to oCookie, so a shared container carries them across
    ''' calls.
    ''' </summary>
    Public Function MySend_Recv(ByVal meth As String, ByVal url As String, ByVal reqStr As String, ByRef reqByte() As Byte, ByVal oCookie As CookieContainer, ByRef suStr As String, ByVal dodown As Boolean) As Byte()
        Dim oReq As HttpWebRequest = WebRequest.Create(url)
        Dim oResp As HttpWebResponse
        Dim oStemW As Stream

        Dim oStem As Stream
        '转联接对像
        oReq.CookieContainer = oCookie
        oReq.Method = meth
            oReq.KeepAlive = False

            oReq.Accept = "text/html, application/xhtml+xml, */*"
            oReq.Referer = url
            oReq.UserAgent = "Mozilla/4.0 (compatible; MSIE 7.0; Windows NT 5.1)"
            oReq.ContentType = "text/xml"

        Select Case meth
            Case "GET"
                Try
                    oResp = DirectCast(oReq.GetResponse(), HttpWebResponse)
                Catch ex As Exception
                    Return Nothing
                End Try

                oCookie.Add(oResp.Cookies)
                oStem = oResp.GetResponseStream
            Case "POST"
                ' The body must be written and its stream closed before GetResponse, which sends
                ' the request.
                oStemW = oReq.GetRequestStream
                If reqByte IsNot Nothing Then
                    reqString(reqByte, oStemW)
                Else
                    reqString(reqStr, oStemW)
                End If
                oStemW.Close()
                Try
                    oResp = DirectCast(oReq.GetResponse(), HttpWebResponse)
                Catch ex As Exception
                    Return Nothing
                End Try

                oCookie.Add(oResp.Cookies)
                oStem = oResp.GetResponseStream
            Case Else
                Return Nothing
        End Select
        ' Decompresses according to the response header so both modes see plain bytes; any other
        ' encoding passes through as received.
        Select Case oResp.ContentEncoding
            Case "gzip"
                oStem = New GZipStream(oStem, CompressionMode.Decompress)
            Case "deflate"
                oStem = New DeflateStream(oStem, CompressionMode.Decompress)
        End Select
        Dim bytebuff As Byte() = New Byte(1023) {}
        Dim i As Integer

        Dim outbyte As Byte()
        If dodown Then
            ' After the final read the event fires once more with a count of 0, which lets
            ' handlers detect the end of the stream.
            i = oStem.Read(bytebuff, 0, bytebuff.Length)
            RaiseEvent GetData(bytebuff, i)
            While i > 0
                i = oStem.Read(bytebuff, 0, bytebuff.Length)
                RaiseEvent GetData(bytebuff, i)
            End While
            oResp.Close()
            ' Nothing is returned in this mode; the data has only gone to the GetData handlers.
            Return outbyte
        Else
            Using memweb As New IO.MemoryStream
                i = oStem.Read(bytebuff, 0, bytebuff.Length)

                While i > 0
                    memweb.Write(bytebuff, 0, i)
                    i = oStem.Read(bytebuff, 0, bytebuff.Length)
                End While
                outbyte = memweb.ToArray
            End Using
            ' The text is decoded with the charset the server reports.
            suStr = bytetToStr(outbyte, oResp.CharacterSet)
            oResp.Close()
            Return outbyte

        End If

    End Function
    Private Function bytetToStr(ByRef outbyte() As Byte, Optional ByVal endcode As String = "gb2312") As String
        Return Encoding.GetEncoding(endcode).GetString(outbyte)
    End Function
    ''' <summary>
    ''' Issues a full GET only to read headers. It returns Content-Length, which HttpWebResponse
    ''' gives as -1 when the header is absent, and sets lastMod. On failure it returns 0 and leaves
    ''' lastMod untouched.
    ''' </summary>
    Public Function getFileLen(ByVal fileUrl As String, ByRef lastMod As Date) As Integer
        Dim oReq As HttpWebRequest = WebRequest.Create(fileUrl)
        Dim oResp As HttpWebResponse
        Dim oCookie As New CookieContainer

        '转联接对像
        oReq.CookieContainer = oCookie

        With oReq
            .Method = "GET"
            .KeepAlive = False
            .Accept = "text/html, application/xhtml+xml, */*"
            .Referer = fileUrl
            .UserAgent = "Mozilla/4.0 (compatible; MSIE 7.0; Windows NT 5.1)"
            .ContentType = "text/xml"
        End With

        Try
            oResp = DirectCast(oReq.GetResponse(), HttpWebResponse)
        Catch ex As Exception
            Return 0
        End Try
        oCookie.Add(oResp.Cookies)
        lastMod = oResp.LastModified
        getFileLen = oResp.ContentLength
        oResp.Close()

    End Function
    ''' <summary>
    ''' Text bodies are encoded as UTF-8 whatever ContentType the request declares.
    ''' </summary>
    Private Sub reqString(ByVal reqStr As String, ByVal oStemW As Stream)
        Dim contt As Byte() = Encoding.UTF8.GetBytes(reqStr)
        oStemW.Write(contt, 0, contt.Length)
    End Sub
    Private Sub reqString(ByVal reqStr As Byte(), ByVal oStemW As Stream)
        oStemW.Write(reqStr, 0, reqStr.Length)
    End Sub

End Class
