Imports System.Configuration
Imports Cylaza.Mediware.CAS.Domain
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core
    Public Class SettingsBLL
        ''' <summary>
        ''' Reads the hospital's settings row; Nothing when the table holds none.
        ''' </summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' Each call opens its own connection from the "EMR" connection string, and the nested
            ' Using blocks close the reader, command and connection on every path, including the
            ' early Return Nothing.
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("EMR").ConnectionString)
                con.Open()
                ' ORDER BY hospital_id with LIMIT 1 makes the choice fixed when several rows
                ' exist: the row with the lowest hospital_id is the one returned.
                Using cmd As New NpgsqlCommand("SELECT ftp_user_name, ftp_password, ftp_image_path, web_image_path FROM hospital_settings ORDER BY hospital_id LIMIT 1", con)
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        If Not reader.Read() Then Return Nothing
                        ' Columns are read by ordinal, so the order of these four assignments must
                        ' match the SELECT list.
                        Return New HospitalSettingsDto With {
                            .FtpUserName = reader.GetString(0),
                            .FtpPassword = reader.GetString(1),
                            .FtpImagePath = reader.GetString(2),
                            .WebImagePath = reader.GetString(3)}
                    End Using
                End Using
            End Using
        End Function
    End Class
End Namespace
