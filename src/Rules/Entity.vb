' Manages entity records in the archive database: validation, insert, update, soft delete and
' restore, hard delete, history listing, filtered search and report printing. Most methods take an
' optional CommandConnection. When none is passed, the method opens one on
' Setting.Archive.StringConnection, commits or rolls back its transaction itself, and closes it in
' Finally. When one is passed, the method works inside the caller's transaction and leaves commit
' to the caller. Modify, Trash and UnTrash reload the stored row through GetSingle, which
' delegates to the condition-string GetList, so the whole read-change-write runs on one
' connection. Inserts and updates also rewrite the entity's feature values through Feature, and
' each write except Delete records a history entry through AddHistory.
Imports DataPLAN_SDK.Data.Common
Imports DataPLAN_SDK.Rules.DataAccess
Imports ClientLibrary.Data.People
Imports DataPLAN_SDK.Rules
Imports DataPLAN_SDK.Rules.Common
Imports DataPLAN_SDK.Rules.Security
Imports xPlanToolkit.Windows.Forms.ReportNet
Imports xPlanToolkit.Windows.Forms.Report
Imports System.Windows.Forms

Namespace Rules
Partial Public Module Entity


#Region "ADD MODIFY DELETE"

    ''' <summary>
    ''' Checks only the first row, since every caller passes a single-record table. A blank fiscal
    ''' code or name throws before any connection is opened, so nothing is written.
    ''' </summary>
    Friend Sub Validated(ByVal DT As EntityDataTable)
        With DT.Rows(0)
            If .Item(DT.FiscalCodeColumn) = String.Empty Then Throw New Exception("E' necessario inserire il codice fiscale.")
            If .Item(DT.NameColumn) = String.Empty Then Throw New Exception("E' necessario inserire almeno il nome.")
        End With
    End Sub

    ''' <summary>
    ''' Returns the new record id produced by cmdInsert. The insert, the history entry and every
    ''' feature row share one transaction, so a failure in any of them undoes all of them when this
    ''' method owns the connection.
    ''' </summary>
    Friend Function AddNew(ByVal DT As EntityDataTable, _
                           ByVal DT_Feature As Feature_Entity_DefaultDataTable, _
                           Optional ByVal CommandConnection As CommandConnection = Nothing) As Long
        Security.HavePermission(Setting.Common.EntityName, Security.PermitionType.Update)
        Validated(DT)
        ' Set only when this method creates the connection. It decides who commits, rolls back and
        ' closes: this method or the caller.
        Dim ToCommit As Boolean = False
        Try
            If IsNothing(CommandConnection) Then
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
                ToCommit = True
            End If
            AddNew = cmdInsert(DT, CommandConnection, True)
            ' The id is written back into the caller's row before AddHistory runs, so the table
            ' passed to history carries the new key rather than the unsaved one.
            DT.Rows(0).Item(DT.IdColumn) = AddNew
            AddHistory(DT, Common.Trash.ActionType.Insert, CommandConnection)
            ' Each feature row in DT_Feature becomes one stored feature for the new id. An empty
            ' DT_Feature simply stores no features.
            For Each DR As Feature_Entity_DefaultRow In DT_Feature.Rows
                Feature.AddNew(AddNew, DR.IdFeature, DR.FeatureValue, CommandConnection)
            Next
            If ToCommit = True Then CommandConnection.Transaction.Commit()
        Catch ex As Exception
            If ToCommit = True Then CommandConnection.Transaction.Rollback()
            ' The exception is rethrown after rollback, so callers still see the failure. With a
            ' caller-owned connection, rollback is left to the caller.
            Throw ex
        Finally
            If ToCommit = True Then CommandConnection.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' DT_M must hold the edited record in its first row and must contain every column of the
    ''' entity table under the same caption. A missing caption makes the copy below throw, which
    ''' rolls back the change.
    ''' </summary>
    Friend Sub Modify(ByVal DT_M As EntityDataTable, _
                      ByVal DT_Feature As Feature_Entity_DefaultDataTable, _
                      Optional ByVal CommandConnection As CommandConnection = Nothing)
        Security.HavePermission(Setting.Common.EntityName, Security.PermitionType.Update)
        Validated(DT_M)

        Dim ToCommit As Boolean = False
        Try
            If IsNothing(CommandConnection) Then
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
                ToCommit = True
            End If

            Dim Id As Long = DT_M.Rows(0).Item(DT_M.IdColumn)
            Dim DT As New EntityDataTable
            ' Reloads the stored row on the same connection and overwrites each of its columns
            ' with DT_M's value. The table handed to cmdModify is therefore the freshly read one.
            ' If no record has this id, Rows(0) throws.
            DT = GetSingle(Id, CommandConnection)
            For Each C As DataColumn In DT.Columns
                DT.Rows(0).Item(C.Caption) = DT_M.Rows(0).Item(C.Caption)
            Next
            DataPLAN_SDK.Rules.DataAccess.cmdModify(DT, CommandConnection)
            AddHistory(DT, Common.Trash.ActionType.Modify, CommandConnection)

            ' Features are replaced wholesale: all stored ones for this id are deleted, then
            ' DT_Feature is reinserted. A feature left out of DT_Feature is therefore removed.
            Feature.Delete(Id, CommandConnection)
            For Each DR As Feature_Entity_DefaultRow In DT_Feature.Rows
                Feature.AddNew(Id, DR.IdFeature, DR.FeatureValue, CommandConnection)
            Next
            If ToCommit = True Then CommandConnection.Transaction.Commit()
        Catch ex As Exception
            If ToCommit = True Then CommandConnection.Transaction.Rollback()
            Throw ex
        Finally
            If ToCommit = True Then CommandConnection.Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Soft delete: sets the trashed flag and records a Trash history action. The row stays in the
    ''' table, and the filter-based GetList hides it through its IsTrashed=FALSE condition.
    ''' </summary>
    Friend Sub Trash(ByVal Id As Integer, Optional ByVal CommandConnection As CommandConnection = Nothing)
        Security.HavePermission(Setting.Common.EntityName, Security.PermitionType.Update)
        Dim ToCommit As Boolean = False
        Try
            If IsNothing(CommandConnection) Then
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
                ToCommit = True
            End If

            Dim DT As New EntityDataTable
            DT = GetSingle(Id, CommandConnection)
            DT.Rows(0).Item(DT.IsTrashedColumn) = True
            DataPLAN_SDK.Rules.DataAccess.cmdModify(DT, CommandConnection)
            AddHistory(DT, Common.Trash.ActionType.Trash, CommandConnection)

            If ToCommit = True Then CommandConnection.Transaction.Commit()
        Catch ex As Exception
            If ToCommit = True Then CommandConnection.Transaction.Rollback()
            Throw ex
        Finally
            If ToCommit = True Then CommandConnection.Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reverses Trash by clearing the flag on the reloaded row and records an UnTrash history
    ''' action.
    ''' </summary>
    Friend Sub UnTrash(ByVal Id As Integer, Optional ByVal CommandConnection As CommandConnection = Nothing)
        Security.HavePermission(Setting.Common.EntityName, Security.PermitionType.Update)
        Dim ToCommit As Boolean = False
        Try
            If IsNothing(CommandConnection) Then
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
                ToCommit = True
            End If

            Dim DT As New EntityDataTable
            DT = GetSingle(Id, CommandConnection)
            DT.Rows(0).Item(DT.IsTrashedColumn) = False
            DataPLAN_SDK.Rules.DataAccess.cmdModify(DT, CommandConnection)
            AddHistory(DT, Common.Trash.ActionType.UnTrash, CommandConnection)

            If ToCommit = True Then CommandConnection.Transaction.Commit()
        Catch ex As Exception
            If ToCommit = True Then CommandConnection.Transaction.Rollback()
            Throw ex
        Finally
            If ToCommit = True Then CommandConnection.Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row outright with a WHERE on the id column. Unlike Trash, it writes no history
    ''' entry and does not touch the stored features.
    ''' </summary>
    Friend Sub Delete(ByVal Id As Integer, Optional ByVal CommandConnection As CommandConnection = Nothing)
        Security.HavePermission(Setting.Common.EntityName, Security.PermitionType.Update)
        Dim ToCommit As Boolean = False
        Try
            If IsNothing(CommandConnection) Then
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
                ToCommit = True
            End If

            ' The table instance is only a source for the table name and id column caption; it is
            ' never filled.
            Dim DT As New EntityDataTable
            DataPLAN_SDK.Rules.DataAccess.cmdDelete(DT.TableName, " WHERE " & DT.IdColumn.Caption & " = " & Id, CommandConnection)

            If ToCommit = True Then CommandConnection.Transaction.Commit()
        Catch ex As Exception
            If ToCommit = True Then CommandConnection.Transaction.Rollback()
            Throw ex
        Finally
            If ToCommit = True Then CommandConnection.Connection.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Always opens, commits and closes its own connection, so it cannot join a caller's
    ''' transaction.
    ''' </summary>
    Public Function GetHistoryList(ByVal id As Long) As Entity_HistoryDataTable
        Security.HavePermission(Setting.Common.EntityName, Security.PermitionType.Read)
        Dim CommandConnection As New CommandConnection(Setting.Archive.StringConnection)
        Try
            Dim DT As New Entity_HistoryDataTable
            Dim SQL As String = "SELECT * FROM " & DT.TableName & " WHERE " & DT.TableName & "." & DT.IdColumn.Caption & "=" & id
            DT = cmdSelect(DT, SQL, CommandConnection)

            Dim BankDT As New Common_DataPLAN_BankDataTable
            ' The bank list is loaded once and searched in memory for every history row, instead
            ' of querying the database per row.
            BankDT = Common_DataPLAN_Bank.GetList()
            For Each R As Entity_HistoryRow In DT.Rows
                ' Fills the display columns HistoryAction and Bank, which are computed here rather
                ' than read from the stored history.
                R.HistoryAction = Common.Trash.GetActionTypeString(R.HistoryIdAction)
                If R.IdBank > 0 Then
                    Try
                        ' Select returns an empty array when no bank has this id, so indexing (0)
                        ' throws. The Catch turns that into the text "Non presente". Rows with
                        ' IdBank 0 or below keep Bank unset.
                        R.Bank = BankDT.Select(BankDT.IdColumn.Caption & "=" & R.IdBank)(0).Item(BankDT.NameCompleteColumn.Caption)
                    Catch ex As Exception
                        R.Bank = "Non presente"
                    End Try
                End If
            Next

            GetHistoryList = DT
            CommandConnection.Transaction.Commit()
        Catch ex As Exception
            CommandConnection.Transaction.Rollback()
            Throw ex
        Finally
            CommandConnection.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Criteria for the filter-based GetList; an empty string field means that criterion is not
    ''' applied.
    ''' </summary>
    Public Class SearchFilter
        Public Name As String = String.Empty
        Public Address As String = String.Empty
        Public DateBirth As String = String.Empty
        Public FiscalCode As String = String.Empty
        Public PIVA As String = String.Empty
        Public Phone As String = String.Empty
        Public Email As String = String.Empty
        Public Web As String = String.Empty
        Public IdBank As String = String.Empty
        ''' <summary>
        ''' Each new SearchFilter loads the default feature list for the entity on construction, so
        ''' building a filter already reads the database. A FeatureValue left as '' in this table
        ''' adds no feature criterion.
        ''' </summary>
        Public Feature As Feature_Entity_DefaultDataTable = Common.Feature_Entity_Default.GetList(Setting.Common.EntityName, Nothing)
    End Class

    Friend Function GetList(ByVal filter As SearchFilter, Optional ByVal CommandConnection As CommandConnection = Nothing) As EntityDataTable
        Security.HavePermission(Setting.Common.EntityName, Security.PermitionType.Read)

        Dim ToCommit As Boolean = False
        Try
            If IsNothing(CommandConnection) Then
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
                ToCommit = True
            End If
            Dim DT As New EntityDataTable
            Dim Cond As String = String.Empty
            ' Criteria are joined with AND. Single quotes are doubled so that a value like l'arte
            ' stays inside the literal. The '%' & value & '%' concatenation makes a
            ' contains-match.
            If filter.Name <> "" Then Cond &= " AND " & DT.NameCompleteColumn.Caption & " Like '%' & '" & filter.Name.Replace("'", "''") & "' & '%'"
            If filter.Address <> "" Then Cond &= " AND " & DT.AddressCompleteColumn.Caption & " Like '%' & '" & filter.Address.Replace("'", "''") & "' & '%'"
            ' The date is wrapped in # delimiters after any # the user typed is removed, so
            ' "#01/02/2000#" and "01/02/2000" produce the same condition.
            If filter.DateBirth <> "" Then Cond &= " AND " & DT.DateBirthColumn.Caption & " = #" & filter.DateBirth.Replace("#", String.Empty).Replace("'", "''") & "#"
            If filter.Email <> "" Then Cond &= " AND " & DT.EmailColumn.Caption & " Like '%' & '" & filter.Email.Replace("'", "''") & "' & '%'"
            If filter.Web <> "" Then Cond &= " AND " & DT.WebColumn.Caption & " Like '%' & '" & filter.Web.Replace("'", "''") & "' & '%'"
            If filter.FiscalCode <> "" Then Cond &= " AND " & DT.FiscalCodeColumn.Caption & " = '" & filter.FiscalCode.Replace("'", "''") & "'"
            ' Val keeps only the leading number: "12abc" filters on 12, and "abc" filters on 0.
            If filter.IdBank <> "" Then Cond &= " AND " & DT.IdBankColumn.Caption & " = " & Val(filter.IdBank)
            ' A phone value matches if it occurs in any one of the four phone columns, hence the
            ' OR group in parentheses.
            If filter.Phone <> "" Then Cond &= " AND (" & DT.PhoneHomeColumn.Caption & " Like '%' & '" & filter.Phone.Replace("'", "''") & "' & '%' OR " & DT.PhoneOfficeColumn.Caption & " Like '%' & '" & filter.Phone.Replace("'", "''") & "' & '%' OR " & DT.PhoneMobileColumn.Caption & " Like '%' & '" & filter.Phone.Replace("'", "''") & "' & '%' OR " & DT.PhoneFaxColumn.Caption & " Like '%' & '" & filter.Phone.Replace("'", "''") & "' & '%')"
            If filter.PIVA <> "" Then Cond &= " AND " & DT.PIVAColumn.Caption & " Like '%' & '" & filter.PIVA.Replace("'", "''") & "' & '%'"

            If Cond.Length > 0 Then Cond = " AND " & Mid(Cond, 6, Cond.Length)
            ' Trashed entities are always excluded, even when no other criterion is set. In that
            ' case the query returns every non-trashed entity.
            Cond = " WHERE " & DT.IsTrashedColumn.Caption & "=FALSE" & Cond
            GetList = GetList(Cond, CommandConnection)

            ' Feature pruning only runs if at least one filter feature has a non-empty value;
            ' otherwise the SQL result is returned unchanged.
            Dim DR_Feature() As DataRow = filter.Feature.Select(filter.Feature.FeatureValueColumn.Caption & "<>''")
            If DR_Feature.Length > 0 Then
                ' Each remaining entity loads its own features, one query per entity. An entity is
                ' kept only if every criterion finds a stored feature row with the same IdFeature
                ' and a matching value.
                For i As Integer = GetList.Rows.Count - 1 To 0 Step -1
                    Dim DR As EntityRow = GetList.Rows(i)
                    Dim Ft As Feature_EntityDataTable = Feature.GetList(DR.Id, CommandConnection)
                    For Each RF As Feature_Entity_DefaultRow In filter.Feature.Rows
                        Select Case RF.IdType
                            ' Yes/no features use a contains-match with DataTable wildcards. Other
                            ' types need an exact value, and with no value they are skipped.
                            Case DataPLAN_SDK.Data.Common.Feature_Entity_Default.TypeFeature._YESNO
                                Cond = Ft.FeatureValueColumn.Caption & " Like '*" & RF.FeatureValue.Replace("'", "''") & "*'"
                            Case Else
                                If RF.FeatureValue <> String.Empty Then
                                    Cond = Ft.FeatureValueColumn.Caption & "='" & RF.FeatureValue.Replace("'", "''") & "'"
                                Else
                                    Cond = String.Empty
                                End If
                        End Select
                        If Cond <> String.Empty Then
                            DR_Feature = Ft.Select(Ft.IdFeatureColumn.Caption & "=" & RF.IdFeature & " AND " & Cond)
                            If DR_Feature.Length = 0 Then
                                ' Marks the entity row deleted and stops checking its remaining
                                ' criteria. The rows are physically removed only by AcceptChanges
                                ' after the loop.
                                DR.Delete()
                                Exit For
                            End If
                        End If
                    Next
                Next
                GetList.AcceptChanges()
            End If

            If ToCommit = True Then CommandConnection.Transaction.Commit()
        Catch ex As Exception
            If ToCommit = True Then CommandConnection.Transaction.Rollback()
            Throw ex
        Finally
            If ToCommit = True Then CommandConnection.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Condition is appended verbatim after the SELECT, so it must be empty or a complete clause
    ''' starting with WHERE, as both other callers build it.
    ''' </summary>
    Friend Function GetList(ByVal Condition As String, Optional ByVal CommandConnection As CommandConnection = Nothing) As EntityDataTable
        Security.HavePermission(Setting.Common.EntityName, Security.PermitionType.Read)
        Dim ToCommit As Boolean = False
        Try
            If IsNothing(CommandConnection) Then
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
                ToCommit = True
            End If
            Dim DT As New EntityDataTable
            Dim Sql As String = "SELECT * FROM " & DT.TableName
            Sql &= " " & Condition
            GetList = cmdSelect(DT, Sql, CommandConnection)
            If ToCommit = True Then CommandConnection.Transaction.Commit()
        Catch ex As Exception
            If ToCommit = True Then CommandConnection.Transaction.Rollback()
            Throw ex
        Finally
            If ToCommit = True Then CommandConnection.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns a table, not a row: it is empty when the id does not exist. Callers that index
    ''' Rows(0) rely on the record being present.
    ''' </summary>
    Friend Function GetSingle(ByVal Id As Long, Optional ByVal CommandConnection As CommandConnection = Nothing) As EntityDataTable
        Security.HavePermission(Setting.Common.EntityName, Security.PermitionType.Read)
        Dim ToCommit As Boolean = False
        Dim DT As EntityDataTable
        Try
            If IsNothing(CommandConnection) Then
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
                ToCommit = True
            End If
            DT = New EntityDataTable
            GetSingle = GetList(" WHERE " & DT.IdColumn.Caption & " = " & Id, CommandConnection)
            If ToCommit = True Then CommandConnection.Transaction.Commit()
        Catch ex As Exception
            If ToCommit = True Then CommandConnection.Transaction.Rollback()
            Throw ex
        Finally
            If ToCommit = True Then CommandConnection.Connection.Close()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Wraps the table as the single data source of rptEntity.rdlc. It names the source "People_"
    ''' followed by the table's ToString text, and opens the preview under the given MDI parent. No
    ''' permission check is made here.
    ''' </summary>
    Friend Sub Print(ByVal DT As EntityDataTable, ByVal MdiParent As Form)
        Dim O As New DataSourceObject
        O.Name = "People_" & DT.ToString
        O.Value = DT

        Dim List As New List(Of DataSourceObject)
        List.Add(O)

        Report.Preview(Setting.Common.EntityNameParent, Setting.Common.EntityName, "rptEntity.rdlc", List, Setting.Common.EntityDescription, MdiParent)
    End Sub

End Module
End Namespace
