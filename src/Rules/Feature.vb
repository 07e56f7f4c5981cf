Namespace Rules
Public Module Feature

    ''' <summary>
    ''' The row is written through the caller's connection and is not committed here, so it lasts
    ''' only if the caller commits.
    ''' </summary>
    Friend Sub AddNew(ByVal IdEntity As Long, ByVal IdFeature As Long, ByVal FeatureValue As String, ByVal CommandConnection As CommandConnection)
        Dim DT As New Feature_EntityDataTable
        DT.Rows.Add(IdEntity, IdFeature, FeatureValue)
        cmdInsert(DT, CommandConnection)
    End Sub

    Friend Sub Delete(ByVal IdEntity As Long, ByVal CommandConnection As CommandConnection)
        Dim DT As New Feature_EntityDataTable
        ' The column caption is used as the column name; no caption is set, so it equals "Id". The
        ' one value fills the ?, so every feature row of the entity goes.
        cmdDelete(DT.TableName, " WHERE " & DT.IdColumn.Caption & " = ?", CommandConnection, IdEntity)
    End Sub

    ''' <summary>
    ''' With no connection given, it opens one, commits and closes it itself; a given connection is
    ''' left open and uncommitted for its caller.
    ''' </summary>
    Friend Function GetList(ByVal IdEntity As Long, Optional ByVal CommandConnection As CommandConnection = Nothing) As Feature_EntityDataTable
        Dim ToCommit As Boolean = False
        Try
            If IsNothing(CommandConnection) Then
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
                ToCommit = True
            End If
            Dim DT As New Feature_EntityDataTable
            GetList = cmdSelect(DT, "SELECT * FROM " & DT.TableName & " WHERE " & DT.IdColumn.Caption & " = ?", CommandConnection, IdEntity)
            If ToCommit = True Then CommandConnection.Transaction.Commit()
        Catch ex As Exception
            If ToCommit = True Then CommandConnection.Transaction.Rollback()
            Throw ex
        Finally
            ' ToCommit guards this line, so only a connection opened here is closed.
            If ToCommit = True Then CommandConnection.Connection.Close()
        End Try
    End Function

    ' Drops the stored features that the host no longer defines for this entity, and gives every
    ' entity each defined feature it lacks, with the definition's default value.
    Friend Sub UpDateFeature(Optional ByVal CommandConnection As CommandConnection = Nothing)
        Dim ToCommit As Boolean = False
        Try
            If IsNothing(CommandConnection) Then
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
                ToCommit = True
            End If
            ' The definitions are read through the same connection as the changes that follow.
            Dim Def As DataPLAN_SDK.Data.Common.Feature_Entity_DefaultDataTable = DataPLAN_SDK.Rules.Common.Feature_Entity_Default.GetList(Setting.Common.EntityName, CommandConnection)
            Dim DT As New Feature_EntityDataTable
            DT = cmdSelect(DT, "SELECT * FROM " & DT.TableName, CommandConnection)
            For Each R As DataRow In DT.Rows
                ' A stored row is kept only if some definition has its IdFeature; for example, a
                ' stored row with IdFeature 7 is deleted when no definition has IdFeature = 7.
                ' cmdDelete works on the archive, not on DT, so this loop's rows stay in place.
                If Def.Select(Def.IdFeatureColumn.Caption & " = " & R(DT.IdFeatureColumn)).Length = 0 Then
                    cmdDelete(DT.TableName, " WHERE " & DT.IdColumn.Caption & " = ? AND " & DT.IdFeatureColumn.Caption & " = ?", CommandConnection, R(DT.IdColumn), R(DT.IdFeatureColumn))
                End If
            Next
            ' Every returned entity is checked against every definition; DT still holds the rows
            ' deleted above, but those match no definition, so they never block an insert.
            For Each E As EntityRow In Entity.GetList(String.Empty, CommandConnection).Rows
                For Each D As DataPLAN_SDK.Data.Common.Feature_Entity_DefaultRow In Def.Rows
                    ' For example, if entity 5 has no stored row for feature 3, a row (5, 3,
                    ' DefaultValue of feature 3) is added.
                    If DT.Select(DT.IdColumn.Caption & " = " & E.Id & " AND " & DT.IdFeatureColumn.Caption & " = " & D.IdFeature).Length = 0 Then
                        AddNew(E.Id, D.IdFeature, D("DefaultValue"), CommandConnection)
                    End If
                Next
            Next
            ' There is one commit after all deletes and inserts, so a failure with its own
            ' connection rolls back every change made here.
            If ToCommit = True Then CommandConnection.Transaction.Commit()
        Catch ex As Exception
            If ToCommit = True Then CommandConnection.Transaction.Rollback()
            Throw ex
        Finally
            If ToCommit = True Then CommandConnection.Connection.Close()
        End Try
    End Sub

End Module
End Namespace
