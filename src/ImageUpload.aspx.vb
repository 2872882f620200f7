Imports System.Drawing
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.IO

Partial Class EMR_ImageUpload
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The page handles a patient photo through three steps: upload or capture, crop, then publish.
    ''' An uploaded file (btnUploadImage) or a base64 canvas capture (btnCanvasCrop) is written
    ''' under Documents/Temp, and its site-relative path is kept in ViewState("FileName"). The crop
    ''' handlers then read that path, and CropImage overwrites the temp file in place. btnSave sends
    ''' that file over FTP to the PatientPhoto folder and records the generated name
    ''' (ViewState("SaveFileName"), set inside FileUpload) against the patient. CropSuccessData
    ''' carries a crop's output size and outcome back to the handlers.
    ''' </summary>
    Public Structure CropSuccessData
        Dim Width As Single
        Dim Height As Single
        ''' <summary>
        ''' Width and Height are filled only after the cropped image is saved, so a result with
        ''' Success False keeps both at 0.
        ''' </summary>
        Dim Success As Boolean
    End Structure

    ''' <summary>
    ''' Only the first GET runs the session check and switches the form to multipart/form-data,
    ''' which the FileUpload1 control needs to post file bytes.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then
            Dim clsGen As GenFunction = New GenFunction
            clsGen.CheckSession()
            Page.Form.Enctype = "multipart/form-data"
        End If

    End Sub
    ''' <summary>
    ''' Builds the server-side name, makes sure the FTP folder exists, uploads, then deletes the
    ''' local temp file; returns False only when an exception escapes, which includes a WebException
    ''' rethrown by UploadFile, and in that case the local file is not deleted.
    ''' </summary>
    Private Function FileUpload(ByVal FtpUserName As String, ByVal FtpPassword As String, ByVal FileName As String, ByVal sFilePath As String, ByVal sFtpPath As String) As Boolean
        Try
            Dim sFileNameArray As String() = Path.GetFileName(FileName).Split(".")
            ' Path.GetFileName keeps only the last segment of PT_NO after backslashes become
            ' slashes, so for example PT_NO "P100" gives "P100_<ddMMyyyyhhmmss>_<random
            ' digits>_F<last 5 session id chars>". The hh format is the 12-hour clock.
            Dim SaveFileName As String = Path.GetFileName(Replace(Request("PT_NO"), "\", "/")) & "_" & DateTime.Now.ToString("ddMMyyyyhhmmss") & "_" & Rnd(1500).ToString().Replace(".", "") & "_F" & Right(Web.HttpContext.Current.Session.SessionID, 5).ToUpper()
            ' For "photo.jpg" the split gives "jpg" as the last piece and ".jpg" is appended; a
            ' name with no dot gets no extension.
            If sFileNameArray.Length > 1 Then
                SaveFileName = SaveFileName & "." & sFileNameArray(sFileNameArray.Length - 1)
            End If
            ' btnSave_Click reads this value after this method returns, so it must be stored
            ' before the upload is attempted.
            Me.ViewState("SaveFileName") = SaveFileName
            ' FolderCreate returns True on every path shown, so the upload is attempted whether or
            ' not the directory call succeeded.
            If FolderCreate(sFtpPath, FtpUserName, FtpPassword) = True Then
                UploadFile(FileName, sFtpPath & SaveFileName, FtpUserName, FtpPassword)
            End If

            System.IO.File.Delete(FileName)
        Catch ex As Exception
            Dim clsGen As GenFunction = New GenFunction
            clsGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Issues an FTP MKD for ftpPath. A 550 reply (ActionNotTakenFileUnavailable), which servers
    ''' commonly give for an existing directory, is accepted silently. Other WebExceptions are
    ''' logged, and the method still returns True.
    ''' </summary>
    Private Function FolderCreate(ByVal ftpPath As String, ByVal userName As String, ByVal pass As String) As Boolean
        Try
            Dim ftp As System.Net.FtpWebRequest = System.Net.FtpWebRequest.Create(ftpPath)
            ftp.Credentials = New System.Net.NetworkCredential(userName, pass)
            ftp.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory
            ftp.KeepAlive = False
            Dim ftpResponse As System.Net.FtpWebResponse = ftp.GetResponse()
            ftpResponse.Close()
        Catch ftpEx As System.Net.WebException
            Dim response As System.Net.FtpWebResponse = ftpEx.Response
            If response IsNot Nothing AndAlso response.StatusCode = System.Net.FtpStatusCode.ActionNotTakenFileUnavailable Then
                response.Close()
                Return True
            Else
                If response IsNot Nothing Then response.Close()
                Dim clsGen As GenFunction = New GenFunction
                clsGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ftpEx.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ftpEx, "", "")

            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads the whole source file into memory, then writes it in one request using passive binary
    ''' mode. A WebException is logged and rethrown to the caller; other exceptions propagate
    ''' unlogged.
    ''' </summary>
    Private Function UploadFile(ByVal SourceFile As String, ByVal FtpFileName As String, ByVal ftpUserName As String, ByVal ftpPassword As String) As Boolean

        Try
            Dim ftpRequest As System.Net.FtpWebRequest = System.Net.WebRequest.Create(FtpFileName)
            ftpRequest.Method = System.Net.WebRequestMethods.Ftp.UploadFile
            ftpRequest.Credentials = New System.Net.NetworkCredential(ftpUserName, ftpPassword)
            ftpRequest.UsePassive = True
            ftpRequest.UseBinary = True
            ftpRequest.KeepAlive = False
            Dim FileBuffer() As Byte, BytesRead As Integer
            Using objFileStream As New FileStream(SourceFile, FileMode.Open)
                ' The length is cast to Integer, so a file over Integer.MaxValue bytes raises an
                ' OverflowException here rather than a WebException.
                ReDim FileBuffer(CType(objFileStream.Length, Integer) - 1)
                BytesRead = objFileStream.Read(FileBuffer, 0, CType(objFileStream.Length, Integer))
                objFileStream.Flush()
                objFileStream.Close()
            End Using
            ' ContentLength is set before GetRequestStream because it cannot be changed once the
            ' request stream is opened.
            ftpRequest.ContentLength = FileBuffer.Length
            Dim objRequestStream As Stream = ftpRequest.GetRequestStream
            Call objRequestStream.Write(FileBuffer, 0, FileBuffer.Length)
            Call objRequestStream.Close()
            ' The response is fetched after the request stream is closed; this is the point where
            ' the server confirms the transfer or a WebException is raised.
            Dim ftpResponse As System.Net.FtpWebResponse = ftpRequest.GetResponse()
            ftpResponse.Close()
            Return True

        Catch ex As System.Net.WebException
            Dim clsGen As GenFunction = New GenFunction
            clsGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Deletes ftpUrl/FileName and reports True only for a 250 FileActionOK reply; any exception,
    ''' including a missing file or bad credentials, yields False.
    ''' </summary>
    Private Function DeleteFtpFile(ByVal ftpUrl As String, ByVal UserName As String, ByVal Password As String, ByVal FileName As String) As Boolean
        Try
            Dim ftpRequest As System.Net.FtpWebRequest = System.Net.WebRequest.Create(ftpUrl & "/" & FileName)
            ftpRequest.Method = System.Net.WebRequestMethods.Ftp.DeleteFile
            ftpRequest.Credentials = New System.Net.NetworkCredential(UserName, Password)
            Dim ftpResponse As System.Net.FtpWebResponse = ftpRequest.GetResponse()
            ftpResponse.Close()
            If ftpResponse.StatusCode = System.Net.FtpStatusCode.FileActionOK Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Crops the image at sImagePath (site-relative, starting with "/"), scaling the client-side
    ''' coordinates to the real pixel size. It then resizes to TargetWidth x TargetHeight and
    ''' overwrites the same file in its original format.
    ''' </summary>
    Private Function CropImage(ByVal sImagePath As String, ByVal x1 As Integer, ByVal y1 As Integer, ByVal Width As Integer, ByVal Height As Integer, Optional ByVal TargetWidth As Integer = 0, Optional ByVal TargetHeight As Integer = 0) As CropSuccessData
        Dim Ratio As Single = 0
        Dim obj As New CropSuccessData
        Dim SrcImage As Bitmap = Nothing
        Try
            SrcImage = Bitmap.FromFile(Server.MapPath("..") & "/" & sImagePath)
            ' Wider images are shown at 640px in the browser, so the selection is measured on the
            ' scaled display. With a 1600px-wide source, Ratio is 2.5, and a selection at x1=100
            ' with width 200 maps to x1=250 and width 500.
            If SrcImage.Width > 640 Then
                Ratio = SrcImage.Width / 640
                If Ratio <= 0 Then
                    Ratio = 1
                End If
            Else
                Ratio = 1
            End If
            x1 = CInt(x1 * Ratio)
            y1 = CInt(y1 * Ratio)
            Width = CInt(Width * Ratio)
            Height = CInt(Height * Ratio)
            ' When no target size is given, the output keeps the scaled selection size, for
            ' example 500 x 500 for a 200 x 200 selection on that 1600px image.
            If TargetWidth = 0 Then TargetWidth = Width
            If TargetHeight = 0 Then TargetHeight = Height
            Using DestImage As Bitmap = New Bitmap(TargetWidth, TargetHeight)
                DestImage.SetResolution(SrcImage.HorizontalResolution, SrcImage.VerticalResolution)
                Using g As Graphics = Graphics.FromImage(DestImage)
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                    g.DrawImage(SrcImage, New Rectangle(0, 0, TargetWidth, TargetHeight), New Rectangle(x1, y1, Width, Height), GraphicsUnit.Pixel)
                    ' Draws a fixed text in a 3pt gray font at the top-left corner of the output.
                    g.DrawString("Brarenor", New Font("Arial", 3), Brushes.Gray, New Point(0, 0))
                    ' The format is read before the source is disposed, because RawFormat is not
                    ' available afterwards.
                    Dim ImgFormat As System.Drawing.Imaging.ImageFormat = SrcImage.RawFormat
                    ' Bitmap.FromFile holds the file open, so the source must be released before
                    ' DestImage.Save writes to the same path. The Finally block's second Dispose
                    ' on the same Bitmap does no harm.
                    SrcImage.Dispose()


                    ' The save path swaps "/" for the platform separator; the load path above uses
                    ' the site-relative path as given.
                    DestImage.Save((Server.MapPath("..") & sImagePath).Replace("/", Path.DirectorySeparatorChar), ImgFormat)


                    obj.Width = TargetWidth
                    obj.Height = TargetHeight
                    obj.Success = True
                    Return obj
                End Using
            End Using
        Catch ex As Exception
            obj.Success = False
            Return obj
        Finally
            If SrcImage IsNot Nothing Then SrcImage.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Accepts a name only when its extension matches a pattern from an installed GDI+ decoder. For
    ''' example, "*.JPG;*.JPEG;*.JPE;*.JFIF" is split and has its "*" trimmed to ".JPG", which
    ''' equals ".jpg" ignoring case. A name with no extension returns False.
    ''' </summary>
    Private Function IsImageFileName(ByVal FileName As String) As Boolean
        Dim sExt As String = Path.GetExtension(FileName)
        If String.IsNullOrEmpty(sExt) Then Return False
        For Each codec As System.Drawing.Imaging.ImageCodecInfo In System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()
            If codec.FilenameExtension Is Nothing Then Continue For
            For Each sPattern As String In codec.FilenameExtension.Split(";"c)
                If String.Equals(sPattern.Trim().TrimStart("*"c), sExt, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Saves the posted file to Documents/Temp and shows it in both the crop and preview images. It
    ''' stores the path for the crop and save handlers, and hides Save until a crop succeeds.
    ''' </summary>
    Protected Sub btnUploadImage_Click(sender As Object, e As EventArgs) Handles btnUploadImage.Click
        Try
            ' The GUID prefix keeps concurrent uploads with the same original name from
            ' overwriting each other in the shared temp folder.
            Dim sUploadName As String = Guid.NewGuid().ToString("N") & "_" & Path.GetFileName(FileUpload1.FileName)
            If FileUpload1.HasFile() AndAlso IsImageFileName(sUploadName) Then
                FileUpload1.SaveAs(Server.MapPath("..") & "/Documents/Temp/" & sUploadName)
                imgUpload.Src = "../Documents/Temp/" & sUploadName
                imgPreview.Src = "../Documents/Temp/" & sUploadName
                Me.ViewState("FileName") = "/Documents/Temp/" & sUploadName
                Dim SrcImage As Bitmap = Bitmap.FromFile(Server.MapPath("..") & "/Documents/Temp/" & sUploadName)
                ' Limiting the preview to 640px matches the 640 base that CropImage uses to scale
                ' the selection back to source pixels.
                If SrcImage.Width > 640 Then
                    imgUpload.Style.Item("width") = "640px"
                End If
                btnSave.Style.Item("display") = "none"
                SrcImage.Dispose()
            End If
        Catch ex As Exception
            Dim clsGen As GenFunction = New GenFunction
            clsGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Decodes base64 text and writes the bytes to ImagePath, replacing any existing file. Any
    ''' failure, such as text that is not valid base64 or an unwritable path, returns False. An
    ''' exception thrown after the FileStream opens leaves it to be closed by finalization.
    ''' </summary>
    Private Function SaveCanvasImage(ByVal ImageData As String, ByVal ImagePath As String) As Boolean
        Try
            Dim ImageBytes As Byte() = Convert.FromBase64String(ImageData)
            Dim fs As FileStream = New FileStream(ImagePath, FileMode.Create)
            Dim bw As BinaryWriter = New BinaryWriter(fs)
            bw.Write(ImageBytes)
            bw.Close()
            bw.Dispose()
            fs.Close()
            fs.Dispose()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Crops the last uploaded image using the hidden x1, y1, w and h values. It runs only when a
    ''' width and height above zero were posted.
    ''' </summary>
    Protected Sub btnCrop_Click(sender As Object, e As EventArgs) Handles btnCrop.Click
        Try
            Dim objSuccess As New CropSuccessData
            ' And does not short-circuit, and ToString is called on ViewState("FileName"). If no
            ' upload happened in this page's lifetime, that value is Nothing, and the resulting
            ' exception is caught and logged below.
            If Me.ViewState("FileName").ToString().Length > 0 And Val(w.Value) > 0 And Val(h.Value) > 0 Then
                ' Width and Height from the request, when both are non-empty, fix the output size;
                ' otherwise the output keeps the scaled selection size.
                If Len(Request("Width")) > 0 And Len(Request("Height")) > 0 Then
                    objSuccess = CropImage(Me.ViewState("FileName").ToString(), Val(x1.Value), Val(y1.Value), Val(w.Value), Val(h.Value), Val(Request("Width")), Val(Request("Height")))
                Else
                    objSuccess = CropImage(Me.ViewState("FileName").ToString(), Val(x1.Value), Val(y1.Value), Val(w.Value), Val(h.Value))
                End If
                If objSuccess.Success = True Then
                    ' Re-pointing the image at the same path shows the overwritten, cropped file.
                    imgUpload.Src = ".." & Me.ViewState("FileName")
                    If objSuccess.Width > 640 Then
                        imgUpload.Style.Item("width") = "640px"
                    Else
                        imgUpload.Style.Item("width") = "auto"
                    End If
                    btnSave.Style.Item("display") = "block"
                End If
            End If
        Catch ex As Exception
            Dim clsGen As GenFunction = New GenFunction
            clsGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Writes the canvas capture as a new PNG under Documents/Temp, makes it the current file, and
    ''' crops it like btnCrop_Click. Unlike that handler, it does not check that w and h are above
    ''' zero first. On failure it shows an error message to the user as well as logging.
    ''' </summary>
    Protected Sub btnCanvasCrop_ServerClick(sender As Object, e As EventArgs) Handles btnCanvasCrop.ServerClick
        Dim clsGen As New GenFunction
        Try
            Dim objSuccess As New CropSuccessData
            Dim FileName As String = "/Documents/Temp/Camera_" & DateTime.Now.ToString("ddMMyyyyhhmmss") & "_" & Rnd(1500).ToString().Replace(".", "") & ".png"
            Me.ViewState("FileName") = FileName
            If SaveCanvasImage(txtCanvasImage.Value, Server.MapPath("..") & FileName) Then
                If Len(Request("Width")) > 0 And Len(Request("Height")) > 0 Then
                    objSuccess = CropImage(Me.ViewState("FileName").ToString(), Val(x1.Value), Val(y1.Value), Val(w.Value), Val(h.Value), Val(Request("Width")), Val(Request("Height")))
                Else
                    objSuccess = CropImage(Me.ViewState("FileName").ToString(), Val(x1.Value), Val(y1.Value), Val(w.Value), Val(h.Value))
                End If
                If objSuccess.Success = True Then
                    imgUpload.Src = ".." & Me.ViewState("FileName")
                    If objSuccess.Width > 640 Then
                        imgUpload.Style.Item("width") = "640px"
                    Else
                        imgUpload.Style.Item("width") = "auto"
                    End If
                    btnSave.Style.Item("display") = "block"
                End If
            End If

        Catch ex As Exception
            clsGen.RunScript(Me, "ShowError('Error','Failed to crop photo');", True)
            clsGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Loads the FTP credentials and paths from hospital settings and uploads the current temp file
    ''' to FtpImagePath/PatientPhoto/. It then links the generated name to PT_NO and, on success,
    ''' updates the session photo and shows the web URL.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim objSettingsBll As New SettingsBLL
        Dim objHospitalSettings As New HospitalSettingsDto
        Dim PatientBll As New PatientBLL

        Dim clsGen As New GenFunction
        Try
            objHospitalSettings = objSettingsBll.GetHospitalSettings()
            Dim FtpUserName, FtpPassword, SourceFilePath, DestinationFilePath, SourceFileName As String
            FtpUserName = objHospitalSettings.FtpUserName
            FtpPassword = objHospitalSettings.FtpPassword
            SourceFilePath = ""
            DestinationFilePath = objHospitalSettings.FtpImagePath & "/PatientPhoto/"
            SourceFileName = Server.MapPath("..") & Me.ViewState("FileName")
            ' FileUpload must run before UpdatePatientPhoto, because it is what sets
            ' ViewState("SaveFileName").
            Dim blnUploaded As Boolean = FileUpload(FtpUserName, FtpPassword, SourceFileName, SourceFilePath, DestinationFilePath)
            If blnUploaded = True Then
                If True = PatientBll.UpdatePatientPhoto(Request("PT_NO"), Me.ViewState("SaveFileName"), Session("UserCode")) Then
                    Session("PatientPhoto") = Me.ViewState("SaveFileName")
                    imgUpload.Src = objHospitalSettings.WebImagePath & "/PatientPhoto/" & Me.ViewState("SaveFileName")
                Else
                    ' A failed database update is treated as a failed save, although the file has
                    ' already been uploaded and the local copy deleted.
                    blnUploaded = False
                End If
            End If
            ' Save is hidden whatever the outcome, so a further save needs a new crop.
            btnSave.Style.Item("display") = "none"
            If blnUploaded = True Then
                clsGen.RunScript(Me, "ShowError('Info','Photo updated');", True)
                clsGen.RunScript(Me, "RefreshPatientInfo()", False)
            Else
                clsGen.RunScript(Me, "ShowError('Error','Failed to update photo');", True)
            End If
        Catch ex As Exception
            clsGen.RunScript(Me, "ShowError('Error','Failed to update photo');", True)
            clsGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Each script block gets a key made of a timestamp and a random number, because
    ''' RegisterClientScriptBlock ignores a second block with the same type and key.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String)
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub


End Class
