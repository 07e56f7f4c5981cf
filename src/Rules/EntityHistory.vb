Namespace Rules
Partial Public Module Entity

    ' Writes one Entity_History row: the values of the first row of DT, the action and the date.
    Private Sub AddHistory(ByVal DT As EntityDataTable, ByVal Action As DataPLAN_SDK.Rules.Common.Trash.ActionType, ByVal CommandConnection As CommandConnection)
        Dim DT_H As New Entity_HistoryDataTable
        Dim R As DataRow = DT_H.NewRow
        For Each C As DataColumn In DT.Columns
            R(C.Caption) = DT.Rows(0).Item(C)
        Next
        R(DT_H.HistoryIdActionColumn) = Action
        R(DT_H.HistoryDateColumn) = Now
        DT_H.Rows.Add(R)
        cmdInsert(DT_H, CommandConnection)
    End Sub

End Module
End Namespace
