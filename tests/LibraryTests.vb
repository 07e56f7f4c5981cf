''' <summary>
''' Exercises LibraryManager's menu, licence, address book, trash and feature-update calls, together
''' with the Entity and Feature calls they work alongside, each test on the archive Archive builds
''' for it. Clients are stored through Entity.AddNew with the Features helper, and results are
''' usually folded into joined strings or a single row, so one assertion checks both content and
''' order. The address book test denies a right and relies on Archive emptying Rights.Denied before
''' each test.
''' </summary>
Public Class LibraryTests
    Inherits Archive

    <Fact>
    Public Sub MenuNodeNamesTheLibrary()
        Assert.Equal("Client", Library.GetEntityName())
        Assert.Equal("Clienti", Library.GetEntityDescription())
        Dim Node As PeopleLibrary.Common.TreeNode = Assert.Single(Library.GetMenuItemList())
        Assert.Equal("- Clienti", Node.Text)
        Assert.Equal("People\Client", Node.Value)
        Assert.NotNull(Node.Image)
        Assert.Same(Library, Node.LibraryMng)
    End Sub

    <Fact>
    Public Sub MenuItemClickOpensNoWindowWhileTheLicenceIsRefused()
        Using Host As New Form With {.IsMdiContainer = True}
            ' License.Check returns False for every key, so the click is expected to add no child
            ' window to the host.
            Library.MenuItemClick("People\Client", Host)
            Assert.Empty(Host.MdiChildren)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLicenceIsNeitherPassedNorStored()
        ' A refused key is expected to come back as False and not to be kept as the licence
        ' number.
        Assert.False(Library.LicenseSetValue("ABC-123"))
        Assert.NotEqual("ABC-123", Library.LicenseGetNumber())
        Assert.False(Library.LicenseCheck(False))
    End Sub

    <Fact>
    Public Sub AddressBookFiltersAndLeavesOutTrashed()
        Dim Mario As EntityDataTable = Client("Mario Rossi")
        Mario.Rows(0)(Mario.EmailColumn) = "mario@rossi.it"
        Dim Luigi As EntityDataTable = Client("Luigi Verdi")
        Luigi.Rows(0)(Luigi.PhoneMobileColumn) = "333 1234"
        Luigi.Rows(0)(Luigi.AddressCompleteColumn) = "Via Roma 1"
        Dim IdMario As Long = Entity.AddNew(Mario, Features())
        Entity.AddNew(Luigi, Features())
        ' Maria Bianchi is trashed, so although "ari" also matches her name, only Mario is
        ' expected back.
        Library.AddressBookDelete(Entity.AddNew(Client("Maria Bianchi"), Features()))

        Dim Found As Func(Of AddressBook.SearchFilter, String) =
            Function(F) String.Join(",", Library.AddressBookGetList(F).Select(String.Empty, "NameComplete").Select(Function(R) R("NameComplete")))
        Assert.Equal("Mario Rossi", Found(New AddressBook.SearchFilter With {.Name = "ari"}))
        Assert.Equal("Luigi Verdi", Found(New AddressBook.SearchFilter With {.Letter = "L"}))
        ' Two filters set together must both match, and "roma" finding "Via Roma 1" shows the
        ' expected match ignores case.
        Assert.Equal("Luigi Verdi", Found(New AddressBook.SearchFilter With {.Phone = "1234", .Address = "roma"}))
        Assert.Equal("Mario Rossi", Found(New AddressBook.SearchFilter With {.Email = "rossi.it"}))
        Dim Row As DataRow = Library.AddressBookGetList(New AddressBook.SearchFilter With {.Name = "Mario"}).Rows(0)
        ' Each address-book row is expected to carry the entity's name and description alongside
        ' its Id and contact fields.
        Assert.Equal({"Client", "Clienti", IdMario.ToString, "mario@rossi.it"}, {Row("EntityName"), Row("EntityDescription"), Row("Id").ToString, Row("Email")})

        ' Once Client.Read is denied, even an empty filter is expected to return no rows.
        DataPLAN_SDK.Rules.Security.Rights.Denied.Add("Client.Read")
        Assert.Empty(Library.AddressBookGetList(New AddressBook.SearchFilter).Rows)
    End Sub

    <Fact>
    Public Sub TrashListsUndoesAndDeletes()
        Dim Id As Long = Entity.AddNew(Client("Mario Rossi"), Features())
        Library.AddressBookDelete(Id)
        Dim Trash As TrashDataTable = Library.TrashGetList()
        ' A trash row is expected to hold the Id, the entity name and the client name, in that
        ' order.
        Assert.Equal({Id.ToString, "Client", "Mario Rossi"}, Trash.Rows(0).ItemArray.Select(Function(V) V.ToString))
        Assert.Empty(Entity.GetList(New Entity.SearchFilter).Rows)

        Library.TrashUndo(Id)
        Assert.Empty(Library.TrashGetList().Rows)
        Assert.Single(Entity.GetList(New Entity.SearchFilter).Rows)

        Library.AddressBookDelete(Id)
        ' The client is trashed again first, so TrashDelete acts on a trashed row and is expected
        ' to remove the row entirely.
        Library.TrashDelete(Id)
        Assert.Empty(Library.TrashGetList().Rows)
        Assert.Empty(Entity.GetSingle(Id).Rows)
    End Sub

    <Fact>
    Public Sub UpDateFeatureFollowsTheHostDefinitions()
        Dim Id As Long = Entity.AddNew(Client("Mario Rossi"), Features("rosso"))
        Dim CC As New CommandConnection(StringConnection)
        ' The features are rewritten straight through the connection to store definition 9, which
        ' no Client definition matches, and to leave definition 2 out.
        Feature.Delete(Id, CC)
        Feature.AddNew(Id, 1, "rosso", CC)
        Feature.AddNew(Id, 9, "dismessa", CC)
        CC.Transaction.Commit()

        Library.UpDateFeature()
        ' After the update, feature 9 is expected to be gone and definition 2 added with its
        ' default "No".
        Assert.Equal("1=rosso,2=No", StoredFeatures(Id))
    End Sub

    <Fact>
    Public Sub AddNewStoresFeaturesAndGetListFindsByFieldAndFeature()
        Dim Id As Long = Entity.AddNew(Client("Mario Rossi", "RSSMRA"), Features("rosso", "Si"))
        ' The apostrophe checks that a quote inside a value still stores and matches as written.
        Dim IdLuigi As Long = Entity.AddNew(Client("Luigi Verdi", "VRDLGU"), Features("verde d'acqua", "Si"))
        Assert.Equal("1=rosso,2=Si", StoredFeatures(Id))

        Dim Filter As New Entity.SearchFilter With {.FiscalCode = "RSSMRA"}
        Assert.Equal(Id, Assert.Single(Entity.GetList(Filter).Rows)("Id"))
        Filter = New Entity.SearchFilter
        ' Row 0 of the filter's feature table is definition 1, so this searches by that feature's
        ' value.
        Filter.Feature.Rows(0)(Filter.Feature.FeatureValueColumn) = "rosso"
        Assert.Equal(Id, Assert.Single(Entity.GetList(Filter).Rows)("Id"))
        Filter.Feature.Rows(0)(Filter.Feature.FeatureValueColumn) = "verde d'acqua"
        Assert.Equal(IdLuigi, Assert.Single(Entity.GetList(Filter).Rows)("Id"))
    End Sub

    <Fact>
    Public Sub ModifyReplacesFieldsAndFeatures()
        Dim Id As Long = Entity.AddNew(Client("Mario Rossi"), Features("rosso", "Si"))
        Dim DT As EntityDataTable = Entity.GetSingle(Id)
        DT.Rows(0)(DT.NameColumn) = "Mario Bianchi"
        Dim Only As Feature_Entity_DefaultDataTable = Features("giallo")
        Only.Rows.RemoveAt(1)
        Entity.Modify(DT, Only)

        Assert.Equal("Mario Bianchi", Entity.GetSingle(Id).Rows(0)("Name"))
        ' Only feature 1 was passed, and feature 2 is not kept, so Modify is expected to replace
        ' the stored features rather than merge them.
        Assert.Equal("1=giallo", StoredFeatures(Id))
    End Sub

    <Fact>
    Public Sub HistoryNamesActionsAndBanks()
        Dim Id As Long = Entity.AddNew(Client("Mario Rossi", IdBank:=1), Features())
        Dim DT As EntityDataTable = Client("Mario Rossi", IdBank:=7)
        DT.Rows(0)(DT.IdColumn) = Id
        Entity.Modify(DT, Features())
        Entity.Trash(Id)

        Dim History As Entity_HistoryDataTable = Entity.GetHistoryList(Id)
        ' The bank name is expected to come from IdBank, and Id 7 has no bank row, so it shows
        ' "Non presente"; the trash entry keeps that last bank.
        Assert.Equal({"Inserimento|Banca Uno", "Modifica|Non presente", "Cestinato|Non presente"},
                     History.Rows.Cast(Of DataRow).Select(Function(R) R("HistoryAction") & "|" & R("Bank")))
    End Sub

    <Fact>
    Public Sub SaveWithoutFiscalCodeIsRefusedWithItsMessage()
        Dim Ex As Exception = Assert.ThrowsAny(Of Exception)(Function() Entity.AddNew(Client("Mario Rossi", ""), Features()))
        Assert.Equal("E' necessario inserire il codice fiscale.", Ex.Message)
        ' A refused save is expected to leave nothing stored.
        Assert.Empty(Entity.GetList(String.Empty).Rows)
    End Sub
End Class
