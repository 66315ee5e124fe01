' Finds the first row of the grid dtGrid whose forest-area and location cells equal the given
' strings, selects it, and reports whether a match was found; md decides which code column is
' matched along with the location.
Partial Public Class frmContracts
    Inherits System.Windows.Forms.Form

    Public Function m_найтиИндекс(ByVal md As String, ByVal cdLes As String, ByVal cdObj As String, ByVal cdWood As String, ByVal sUchLes As String, ByVal sUr As String, ByVal sQu As String, ByVal sWd As String) As Boolean
        Try
            ' Stays -1 when nothing matches, so no row is selected and False is
            ' returned.
            Dim Index As Integer = -1
            ' Mode "1" matches cdObj against КодОбъектаЛС and ignores cdWood; any other md value
            ' matches cdWood against КодПороды and ignores cdObj.
            If md = "1" Then
                ' Convert.ToString turns an empty or DBNull cell into an empty string, so an empty
                ' argument matches blank cells; the non-short-circuit And evaluates every
                ' comparison for each row.
                Dim iXXs = From r In dtGrid.Rows _
                          Where Convert.ToString(CType(r, DataGridViewRow).Cells("КодЛесничества").Value) = cdLes And _
                                Convert.ToString(CType(r, DataGridViewRow).Cells("КодОбъектаЛС").Value) = cdObj And _
                                Convert.ToString(CType(r, DataGridViewRow).Cells("НаименованиеУчЛесничества").Value) = sUchLes And _
                                Convert.ToString(CType(r, DataGridViewRow).Cells("Урочище").Value) = sUr And Convert.ToString(CType(r, DataGridViewRow).Cells("Квартал").Value) = sQu And _
                                Convert.ToString(CType(r, DataGridViewRow).Cells("Выделы").Value) = sWd _
                          Select rowIdx = r.Index

                ' Only the first match in row order is used; later duplicates are ignored.
                If iXXs.Count > 0 Then Index = iXXs(0)
            Else
                Dim iXXs = From r In dtGrid.Rows _
                          Where Convert.ToString(CType(r, DataGridViewRow).Cells("КодЛесничества").Value) = cdLes And _
                                Convert.ToString(CType(r, DataGridViewRow).Cells("КодПороды").Value) = cdWood And _
                                Convert.ToString(CType(r, DataGridViewRow).Cells("НаименованиеУчЛесничества").Value) = sUchLes And _
                                Convert.ToString(CType(r, DataGridViewRow).Cells("Урочище").Value) = sUr And Convert.ToString(CType(r, DataGridViewRow).Cells("Квартал").Value) = sQu And _
                                Convert.ToString(CType(r, DataGridViewRow).Cells("Выделы").Value) = sWd _
                          Select rowIdx = r.Index

                If iXXs.Count > 0 Then Index = iXXs(0)
            End If
            If Index < 0 Then Return False
            ' Marks the found row as selected without changing the grid's CurrentCell.
            dtGrid.Rows(Index).Selected = True
            Return True
        Catch ex As System.Exception
            ' Any other error ends here with False.
            Return False
        End Try
    End Function
End Class
