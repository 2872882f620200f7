Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core
    Public Class PatientBLL
        ''' <summary>
        ''' Stores the photo's file name and who changed it on the patient's row. True when a row was updated.
        ''' </summary>
        Public Function UpdatePatientPhoto(ByVal PtNo As String, ByVal PhotoFileName As String, ByVal UserCode As String) As Boolean
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("EMR").ConnectionString)
                con.Open()
                Using cmd As New NpgsqlCommand("UPDATE patient SET photo_file_name = @photo, photo_updated_by = @user, photo_updated_on = now() WHERE pt_no = @ptno", con)
                    cmd.Parameters.AddWithValue("photo", PhotoFileName)
                    cmd.Parameters.AddWithValue("user", UserCode)
                    cmd.Parameters.AddWithValue("ptno", PtNo)
                    Return cmd.ExecuteNonQuery() > 0
                End Using
            End Using
        End Function
    End Class
End Namespace
