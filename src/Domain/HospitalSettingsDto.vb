Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' The hospital's settings row: where patient photos go by FTP and where the web pages load them from.
    ''' </summary>
    Public Class HospitalSettingsDto
        Public Property FtpUserName As String
        Public Property FtpPassword As String
        Public Property FtpImagePath As String
        Public Property WebImagePath As String
    End Class
End Namespace
