Partial Public Class frmContracts
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Matches on district, subdistrict, tract, quarter and plots, plus the object code when md is
    ''' "1" or the species code otherwise. The other code argument is ignored.
    ''' </summary>
    Public Function m_найтиИндекс(ByVal md As String, ByVal cdLes As String, ByVal cdObj As String, ByVal cdWood As String, ByVal sUchLes As String, ByVal sUr As String, ByVal sQu As String, ByVal sWd As String) As Boolean
        Try
            ' Stays 0 when nothing matches, so the first row is then selected and True is
            ' returned.
            Dim Index As Integer = 0
            If md = "1" Then
                ' And evaluates every condition, so every compared cell of every row is read.
                Dim iXXs = From r In dtGrid.Rows _
                          Where CType(r, DataGridViewRow).Cells("КодЛесничества").Value.ToString() = cdLes And _
                                CType(r, DataGridViewRow).Cells("КодОбъектаЛС").Value.ToString() = cdObj And _
                                CType(r, DataGridViewRow).Cells("НаименованиеУчЛесничества").Value.ToString() = sUchLes And _
                                CType(r, DataGridViewRow).Cells("Урочище").Value.ToString() = sUr And CType(r, DataGridViewRow).Cells("Квартал").Value.ToString() = sQu And _
                                CType(r, DataGridViewRow).Cells("Выделы").Value.ToString() = sWd _
                          Select rowIdx = r.Index

                ' Only the first matching row is used.
                If iXXs.Count > 0 Then Index = iXXs(0)
            Else
                Dim iXXs = From r In dtGrid.Rows _
                          Where CType(r, DataGridViewRow).Cells("КодЛесничества").Value.ToString() = cdLes And _
                                CType(r, DataGridViewRow).Cells("КодПороды").Value.ToString() = cdWood And _
                                CType(r, DataGridViewRow).Cells("НаименованиеУчЛесничества").Value.ToString() = sUchLes And _
                                CType(r, DataGridViewRow).Cells("Урочище").Value.ToString() = sUr And CType(r, DataGridViewRow).Cells("Квартал").Value.ToString() = sQu And _
                                CType(r, DataGridViewRow).Cells("Выделы").Value.ToString() = sWd _
                          Select rowIdx = r.Index

                If iXXs.Count > 0 Then Index = iXXs(0)
            End If
            dtGrid.Rows(Index).Selected = True
            Return True
        Catch ex As System.Exception
            ' A null cell value or an empty grid ends here with False.
            Return False
        End Try
    End Function
End Class
