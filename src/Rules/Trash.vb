Namespace Rules
Public Module Trash

    ' The trashed clients, as rows of the host's trash bin.
    Friend Function GetList(Optional ByVal CommandConnection As CommandConnection = Nothing) As DataPLAN_SDK.Data.Common.TrashDataTable
        Dim DT As New DataPLAN_SDK.Data.Common.TrashDataTable
        Dim DT_E As New EntityDataTable
        ' The condition includes its leading WHERE and reads only rows whose IsTrashed is TRUE.
        DT_E = Entity.GetList(" WHERE " & DT_E.IsTrashedColumn.Caption & "=TRUE", CommandConnection)
        For Each R As DataRow In DT_E.Rows
            ' Values go in by position: the entity Id, this library's EntityName, and the full
            ' name as the description.
            DT.Rows.Add(R(DT_E.IdColumn), Setting.Common.EntityName, R(DT_E.NameCompleteColumn))
        Next
        Return DT
    End Function

End Module
End Namespace
