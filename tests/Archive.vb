<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test gets a new archive file holding the host's banks and feature definitions, and every right.
Public MustInherit Class Archive
    ''' <summary>
    ''' xUnit builds a new test-class instance for each test, so every test also gets its own
    ''' LibraryManager.
    ''' </summary>
    Protected ReadOnly Library As New ClientLibrary.LibraryManager

    Protected Sub New()
        ' GetTempFileName creates an empty file under a unique name; deleting it keeps the name
        ' but leaves no file there, so each test starts without an archive at that path.
        StringConnection = IO.Path.GetTempFileName()
        IO.File.Delete(StringConnection)
        ' Rights.Denied is reached through its type and outlives a test, and a test adds to it, so
        ' it is emptied here; the assembly-wide switch off of parallel runs keeps one test's
        ' denial out of another.
        DataPLAN_SDK.Rules.Security.Rights.Denied.Clear()
        Dim CC As New CommandConnection(StringConnection)
        Dim Bank As New Common_DataPLAN_BankDataTable
        ' Bank 1 gives the history test a bank name to show.
        Bank.Rows.Add(1, "Banca Uno")
        cmdInsert(Bank, CC)
        Dim Def As New Feature_Entity_DefaultDataTable
        ' Definitions 1 and 2 belong to Client and 3 to Supplier; the helpers and the tests
        ' address the Client ones by row position.
        Def.Rows.Add(1, "", "Client", "Colore", Feature_Entity_Default.TypeFeature._TEXT, "blu")
        Def.Rows.Add(2, "", "Client", "Socio", Feature_Entity_Default.TypeFeature._YESNO, "No")
        Def.Rows.Add(3, "", "Supplier", "Settore", Feature_Entity_Default.TypeFeature._TEXT, "")
        cmdInsert(Def, CC)
        CC.Transaction.Commit()
    End Sub

    ' A client row as a window fills it in.
    Protected Shared Function Client(ByVal Name As String, Optional ByVal FiscalCode As String = "CF", Optional ByVal IdBank As Long = 0) As EntityDataTable
        Dim DT As New EntityDataTable
        Dim R As DataRow = DT.NewRow
        R(DT.NameColumn) = Name
        R(DT.NameCompleteColumn) = Name
        R(DT.FiscalCodeColumn) = FiscalCode
        R(DT.IdBankColumn) = IdBank
        DT.Rows.Add(R)
        Return DT
    End Function

    ''' <summary>
    ''' Values are written in the row order GetList returns, so Features("rosso") sets definition 1
    ''' and leaves the other rows as GetList filled them.
    ''' </summary>
    Protected Shared Function Features(ByVal ParamArray Values() As String) As Feature_Entity_DefaultDataTable
        Dim DT As Feature_Entity_DefaultDataTable = DataPLAN_SDK.Rules.Common.Feature_Entity_Default.GetList("Client")
        For i As Integer = 0 To Values.Length - 1
            DT.Rows(i)(DT.FeatureValueColumn) = Values(i)
        Next
        Return DT
    End Function

    ''' <summary>
    ''' Rows are sorted by IdFeature and joined as Id=Value, giving a string such as "1=rosso,2=No"
    ''' that checks content and order in one comparison.
    ''' </summary>
    Protected Shared Function StoredFeatures(ByVal Id As Long) As String
        Dim DT As Feature_EntityDataTable = Feature.GetList(Id)
        Return String.Join(",", DT.Select(String.Empty, "IdFeature").Select(Function(R) R("IdFeature") & "=" & R("FeatureValue")))
    End Function
End Class
