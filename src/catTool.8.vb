' Empties the glossary grid: each row whose first cell holds text has both cells blanked.
Partial Public Module catTool
    Public Sub QAformClearDGV()
        For q = 0 To QAform.dgvGlo.Rows.Count - 1
            With QAform.dgvGlo
                If .Rows(q).Cells(0).Value.ToString <> "" Then
                    .Rows(q).Cells(0).Value = ""
                    .Rows(q).Cells(1).Value = ""
                    ' The first cell takes the second cell's colors, which removes any
                    ' highlighting it carried.
                    .Rows(q).Cells(0).Style.BackColor = .Rows(q).Cells(1).Style.BackColor
                    .Rows(q).Cells(0).Style.ForeColor = .Rows(q).Cells(1).Style.ForeColor
                End If
            End With
        Next
    End Sub
End Module
