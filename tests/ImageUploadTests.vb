Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Xunit

''' <summary>
''' The page's jobs over HTTP on the site that ./run.sh test serves (EMR_URL, its folder in EMR_SITE).
''' All in one class, so they run one after another.
''' </summary>
Public Class ImageUploadTests
    ''' <summary>
    ''' EMR_SITE is the site's folder on disk; the tests read and check the files the page writes
    ''' there directly, so that folder must be reachable from where the tests run.
    ''' </summary>
    Private Shared ReadOnly Site As String = Environment.GetEnvironmentVariable("EMR_SITE")
    ''' <summary>
    ''' Uploads and crops are written here before a save moves them, so the not-an-image test looks
    ''' here for any stray file.
    ''' </summary>
    Private Shared ReadOnly TempFolder As String = Path.Combine(Site, "Documents", "Temp")
    ' As in src/Web.config.
    Private Const Database As String = "Host=127.0.0.1;Port=5432;Database=emr;Username=emr;Password=emr"

    ''' <summary>
    ''' Builds a solid-colour PNG in memory, so each test sets exactly the pixel size the page
    ''' receives.
    ''' </summary>
    Private Shared Function Png(width As Integer, height As Integer) As Byte()
        Using bmp As New Bitmap(width, height), g As Graphics = Graphics.FromImage(bmp), stream As New MemoryStream()
            g.Clear(Color.SteelBlue)
            bmp.Save(stream, ImageFormat.Png)
            Return stream.ToArray()
        End Using
    End Function

    Private Shared Function PixelSize(file As String) As Size
        ' The bytes are read into memory first, so the Image keeps no handle on the file and the
        ' site can still replace or delete it.
        Using img As Image = Image.FromStream(New MemoryStream(System.IO.File.ReadAllBytes(file)))
            Return img.Size
        End Using
    End Function

    Private Shared Function Fields(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' Arguments are taken as name, value, name, value; with an odd count pairs(i + 1) runs
        ' past the end and throws.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    Private Shared Function Upload(page As PageClient, name As String, bytes As Byte()) As String
        ' Opening first refreshes the hidden state fields that PageClient posts back, so the
        ' upload is a postback from a freshly loaded page.
        page.Open()
        Return page.Post(Fields("btnUploadImage", ""), name, bytes)
    End Function

    ''' <summary>The file in the site of the photo that the answer shows in imgUpload.</summary>
    Private Shared Function Shown(html As String) As String
        ' The page writes the path relative to its own folder, so the part after ".." is appended
        ' to Site; with no match the group is empty and only Site comes back.
        Return Site & Regex.Match(html, "<img src=""\.\.(/Documents/[^""]+)"" id=""imgUpload""").Groups(1).Value
    End Function

    Private Shared Function Crop(page As PageClient, x As Integer, y As Integer, w As Integer, h As Integer) As String
        ' x1, y1, w and h are the selection as drawn on the on-screen view, in view pixels, not in
        ' the stored image's pixels.
        Return page.Post(Fields("btnCrop", "Crop", "x1", x.ToString(), "y1", y.ToString(), "w", w.ToString(), "h", h.ToString()))
    End Function

    Private Shared Function Query(sql As String, ParamArray values As Object()) As Object
        Using con As New NpgsqlConnection(Database)
            con.Open()
            Using cmd As New NpgsqlCommand(sql, con)
                For i As Integer = 0 To values.Length - 1
                    ' Values bind to @p0, @p1 and so on in order; ExecuteScalar returns the first
                    ' column of the first row.
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub OpenPage_SignedIn_WritesStaticHtmlWithEncodedQueryValues()
        ' DoCode carries an apostrophe, an ampersand and double quotes so the next checks can see
        ' each one HTML-encoded inside the script the page writes.
        Dim page As New PageClient("PT_NO=P0001&DoCode=" & WebUtility.UrlEncode("O'Neil & ""x""") & "&Popup=1")
        Dim html As String = page.Open()
        Assert.StartsWith("<!DOCTYPE html>", html)
        Assert.Contains("var DoCode = 'O&#39;Neil &amp; &quot;x&quot;';", html)
        Assert.Contains("var Popup = '1';", html)
        Assert.Contains("value=""Choose Photo""", html)
        Assert.Contains("<div id=""UpdatePanel5"">", html)
        Assert.EndsWith("</body>" & vbCrLf & "</html>" & vbCrLf, html)
        ' The client script that drives the page (jQuery, Jcrop) is served from the site's Scripts folder.
        Dim scripts As MatchCollection = Regex.Matches(html, "src=""\.\.(/Scripts/[^""]+)""")
        Assert.Equal(2, scripts.Count)
        For Each script As Match In scripts
            Assert.Equal(HttpStatusCode.OK, page.Client.GetAsync(script.Groups(1).Value).Result.StatusCode)
        Next
    End Sub

    <Fact>
    Public Sub OpenPage_NotSignedIn_RedirectsToSignIn()
        ' Nothing as user code skips the sign-in request, so the session has no UserCode;
        ' redirects are not followed, so the 302 itself is seen.
        Dim answer = New PageClient("PT_NO=P0001", Nothing).Client.GetAsync("/EMR/ImageUpload.aspx?PT_NO=P0001").Result
        Assert.Equal(HttpStatusCode.Found, answer.StatusCode)
        Assert.EndsWith("/Login.aspx", answer.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub UploadPhoto_SavesItAndShowsItAt640px()
        Dim html As String = Upload(New PageClient("PT_NO=P0001"), "upload.png", Png(1280, 960))
        ' A 1280×960 upload must be shown 640px wide; the [^"]* before upload.png allows any
        ' prefix the page puts on the stored name.
        Dim src As String = Regex.Match(html, "<img src=""\.\.(/Documents/Temp/[^""]*upload\.png)"" id=""imgUpload"" style=""width:640px;""").Groups(1).Value
        Assert.NotEmpty(src)
        Assert.Contains("<img src="".." & src & """ id=""imgPreview""", html)
        ' Another user's photo of the same name gets a file of its own.
        Dim other As String = Shown(Upload(New PageClient("PT_NO=P0002"), "upload.png", Png(40, 30)))
        Assert.Equal(New Size(1280, 960), PixelSize(Site & src))
        Assert.Equal(New Size(40, 30), PixelSize(other))
    End Sub

    <Fact>
    Public Sub UploadFile_NotAnImage_IsIgnored()
        ' The bytes are a valid PNG and only the .txt name marks the file as not an image; the
        ' GUID keeps any match in the temp folder traceable to this upload.
        Dim name As String = "notes_" & Guid.NewGuid().ToString("N") & ".txt"
        Dim html As String = Upload(New PageClient("PT_NO=P0001"), name, Png(10, 10))
        Assert.Empty(Directory.GetFiles(TempFolder, "*" & name))
        Assert.DoesNotContain(name, html)
    End Sub

    <Fact>
    Public Sub CropUploadedPhoto_ScalesTheViewsCoordinates_OrTakesTheQuerysSize()
        Dim page As New PageClient("PT_NO=P0001")
        Dim wide As String = Shown(Upload(page, "wide.png", Png(1280, 960)))
        ' Worked numbers: 1280 pixels shown at 640px is a factor of 2, so the 100×50 selection at
        ' (10,20) becomes a 200×100 crop in the file.
        Dim html As String = Crop(page, 10, 20, 100, 50)
        Assert.Equal(New Size(200, 100), PixelSize(wide))
        Assert.Contains("id=""btnSave"" class=""NewButton"" style=""display:block;", html)

        ' With Width and Height in the query, the crop takes that size, 120×160, instead of the
        ' scaled selection.
        page = New PageClient("PT_NO=P0001&Width=120&Height=160")
        Dim sized As String = Shown(Upload(page, "sized.png", Png(400, 300)))
        Crop(page, 0, 0, 90, 120)
        Assert.Equal(New Size(120, 160), PixelSize(sized))
    End Sub

    <Fact>
    Public Sub CropCameraSnapshot_SavesItAsCameraPngAndCropsIt()
        Dim page As New PageClient("PT_NO=P0001")
        page.Open()
        ' The snapshot arrives as base64 PNG text in txtCanvasImage, and the crop runs through
        ' __EVENTTARGET as a script-raised postback, not through a button field.
        Dim html As String = page.Post(Fields("__EVENTTARGET", "btnCanvasCrop", "txtCanvasImage", Convert.ToBase64String(Png(320, 240)),
                                              "x1", "5", "y1", "5", "w", "100", "h", "80"))
        Dim src As String = Regex.Match(html, "<img src=""\.\.(/Documents/Temp/Camera_\w+\.png)"" id=""imgUpload""").Groups(1).Value
        Assert.NotEmpty(src)
        ' The expected size equals the selection, so for this snapshot the view coordinates map
        ' one to one.
        Assert.Equal(New Size(100, 80), PixelSize(Site & src))
    End Sub

    <Fact>
    Public Sub SavePhoto_SendsItByFtpAndStoresItsNameOnThePatient()
        Dim page As New PageClient("PT_NO=P0002", "NURSE7")
        ' A name with two dots keeps its last part as the extension.
        Dim temp As String = Shown(Upload(page, "save.2026.png", Png(300, 200)))
        Crop(page, 0, 0, 150, 100)
        ' The cropped bytes are taken before saving, so the saved copy must match them byte for
        ' byte.
        Dim cropped As Byte() = File.ReadAllBytes(temp)
        Dim html As String = page.Post(Fields("btnSave", "Save Photo"))

        ' The kept extension is .png, the part after the last dot, and the name starts with the
        ' patient number.
        Dim saved As String = Regex.Match(html, "<img src=""\.\./Documents/PatientPhoto/(P0002_\d{14}_\d+_F\w{5}\.png)"" id=""imgUpload""").Groups(1).Value
        Assert.NotEmpty(saved)
        Assert.Equal(cropped, File.ReadAllBytes(Path.Combine(Site, "Documents", "PatientPhoto", saved)))
        ' The temp copy must be gone once the photo is saved.
        Assert.False(File.Exists(temp))
        Assert.Equal(saved, Query("SELECT photo_file_name FROM patient WHERE pt_no = @p0", "P0002"))
        Assert.Equal("NURSE7", Query("SELECT photo_updated_by FROM patient WHERE pt_no = @p0", "P0002"))
        Assert.Contains("ShowError('Info','Photo updated');", html)
        Assert.Contains("RefreshPatientInfo()", html)
    End Sub

    <Fact>
    Public Sub SavePhoto_FtpServerUnreachable_SaysItFailedAndWritesTheLog()
        Dim log As String = Path.Combine(Site, "App_Data", "ErrorLog.txt")
        ' Lines already in the log are counted first, so only lines added by this save are
        ' checked.
        Dim before As Integer = If(File.Exists(log), File.ReadAllLines(log).Length, 0)
        Dim ftp As String = Query("SELECT ftp_image_path FROM hospital_settings WHERE hospital_id = 1")
        ' A port on this machine that nothing listens on.
        Query("UPDATE hospital_settings SET ftp_image_path = @p0 WHERE hospital_id = 1", New Uri(ftp).GetLeftPart(UriPartial.Scheme) & "127.0.0.1:1")
        Dim html As String
        Try
            Dim page As New PageClient("PT_NO=P0001")
            Upload(page, "unsent.png", Png(50, 50))
            html = page.Post(Fields("btnSave", "Save Photo"))
        Finally
            ' Restoring in Finally puts the FTP path back even when the post throws, so the tests
            ' after this one see the original setting.
            Query("UPDATE hospital_settings SET ftp_image_path = @p0 WHERE hospital_id = 1", ftp)
        End Try
        Dim added As String() = File.ReadAllLines(log).Skip(before).ToArray()
        ' The page's failure path must have logged a line naming its FileUpload method.
        Assert.Contains(added, Function(line) line.Contains("Method : FileUpload"))
        Assert.Contains("ShowError('Error','Failed to update photo');", html)
        Assert.DoesNotContain("Photo updated", html)
    End Sub
End Class
