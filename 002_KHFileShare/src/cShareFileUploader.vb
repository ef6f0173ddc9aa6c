''' <summary>
''' Sends one file to the ChunkUri of an upload specification (the reply to Items(id)/Upload).
''' </summary>
Friend Class cShareFileUploader

    ''' <summary>
    ''' Files larger than this raise LargeFileUpload before they are sent.
    ''' </summary>
    Private Const mlLargeFileBytes As Long = 10 * 1024 * 1024

    Public Property ChunkUri As String
    Friend Property MyShare As ShareFileClass

    Public Shared Function NewUploader(ByVal sJSON As String) As cShareFileUploader
        Return FromJSON(Of cShareFileUploader)(sJSON)
    End Function

    ''' <summary>
    ''' Sends the file's bytes in one request. A LargeFileUpload handler that clears bContinue
    ''' stops the upload, and the result then reports UploadError.
    ''' </summary>
    Public Function Upload(ByVal sFolderID As String, ByVal sLocalPath As String) As cShareFileUploadResult
        Dim oResult As New cShareFileUploadResult
        Dim oFile As New IO.FileInfo(sLocalPath)

        If oFile.Length > mlLargeFileBytes Then
            Dim bContinue As Boolean = True
            MyShare.RaiseLargeFileUpload(sLocalPath, bContinue)
            If Not bContinue Then
                oResult.UploadError = True
                Return oResult
            End If
        End If

        Dim sUri As String = ChunkUri & If(ChunkUri.Contains("?"), "&", "?") & "raw=1&fmt=json&filename=" & HttpUtility.UrlEncode(oFile.Name)
        Dim oRequest As Net.HttpWebRequest = Net.WebRequest.Create(sUri)
        FileShareHandler.SetProxy(oRequest, MyShare)
        oRequest.Method = "POST"
        oRequest.ContentType = "application/octet-stream"
        oRequest.ContentLength = oFile.Length
        oRequest.AllowWriteStreamBuffering = False

        Using oInStream As IO.FileStream = oFile.OpenRead, oOutStream As IO.Stream = oRequest.GetRequestStream
            oInStream.CopyTo(oOutStream)
        End Using

        Dim sResults As String
        Using oResponse As Net.WebResponse = oRequest.GetResponse, oReader As New IO.StreamReader(oResponse.GetResponseStream)
            sResults = oReader.ReadToEnd
        End Using

        ' The reply is {"error": false, "value": [{"id": ...}, ...]}, one entry a stored file.
        Dim oReply As Object = New JavaScriptSerializer().Deserialize(Of Object)(sResults)
        oResult.UploadError = oReply.item("error")
        For Each oValue In oReply.item("value")
            Dim oUploaded As New cShareFileUploadedFile
            oUploaded.id = oValue.item("id")
            oResult.UploadedFiles.Add(oUploaded)
        Next
        Return oResult
    End Function

End Class
