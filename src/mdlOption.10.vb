Imports System.Data.OleDb
Imports System.IO

Partial Module mdlOption

    ''' <summary>
    ''' Writes the transport file for ИмпортБД of another workstation: a copy of the working base in
    ''' АрхивыДляПересылки, named from the three combo texts. The copy keeps Версия as it is and holds
    ''' one row in Вход (subject code, forestry code or "*"). The caller has already removed the rows
    ''' of other subjects (and forestries) with n_УдалитьЛишнее.
    ''' </summary>
    Public Sub СоздатьПересФайл(ByVal nameSub As String, ByVal nameLesn As String, ByVal period As String)
        Dim codeSub As String = frmMain.cmbox_СубъектРФ.SelectedValue.ToString()
        Dim codeLesn As String = frmMain.cmbox_Лесничество.SelectedValue.ToString()
        Dim nameFile As String = Application.StartupPath & "\АрхивыДляПересылки\" &
            Trim(Кавычки(nameSub)) & "_" & Trim(Кавычки(nameLesn)) & "_" & period & ".mdb"

        Try
            File.Copy(strBD, nameFile, True)

            Using conn As New OleDbConnection(String.Format(strConnBD, nameFile))
                conn.Open()
                Dim CMD As New OleDbCommand With {.Connection = conn}

                CMD.CommandText = "DELETE FROM Вход"
                CMD.ExecuteNonQuery()
                CMD.CommandText = "INSERT INTO Вход VALUES(?, ?)"
                CMD.Parameters.AddWithValue("@codeSub", codeSub)
                CMD.Parameters.AddWithValue("@codeLesn", codeLesn)
                CMD.ExecuteNonQuery()
            End Using

            MsgBox("Файл для пересылки сохранён:" & vbNewLine & nameFile, MsgBoxStyle.Information, "Пересылка")
        Catch ex As Exception
            ' A copy whose Вход was not rewritten is not left in the folder.
            If File.Exists(nameFile) Then File.Delete(nameFile)
            MsgBox("Ошибка при создании файла для пересылки: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
        End Try
    End Sub

End Module
