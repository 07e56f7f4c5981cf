' The windows as LibraryManager opens them, in the host's MDI window.
Public Class WindowTests
    Inherits Archive
    Implements IDisposable

    ''' <summary>
    ''' The host is disposed in Dispose, which xUnit calls after each test, closing every window
    ''' opened under it.
    ''' </summary>
    Private ReadOnly Host As New Form With {.IsMdiContainer = True}

    Private Function Open(ByVal Window As Form) As Form
        ' The host is shown first, and the window becomes its MDI child before its own Show.
        Host.Show()
        Window.MdiParent = Host
        Window.Show()
        Return Window
    End Function

    Private Shared Function Find(ByVal Window As Form, ByVal Name As String) As Control
        ' Searches child controls at any depth by Name; if no control has that name, indexing the
        ' empty result throws, so a wrong name fails the test here.
        Return Window.Controls.Find(Name, True)(0)
    End Function

    Private Shared Function Grid(ByVal Window As Form, ByVal Name As String) As DataTable
        ' The DataSource table is returned itself, so writing to its rows changes what the window
        ' will read on its next action.
        Return CType(Find(Window, Name), DataGridView).DataSource
    End Function

    Private Shared Sub Click(ByVal Window As Form, ByVal Caption As String)
        ' Buttons are looked up by Name, and the tests pass names matching their captions, such as
        ' "Cerca".
        CType(Find(Window, Caption), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub SearchFindsByNameAndByFeature()
        Dim Id As Long = Entity.AddNew(Client("Mario Rossi"), Features("rosso"))
        Entity.AddNew(Client("Luigi Verdi"), Features("verde"))
        Dim W As Form = Open(New frmEntity)
        Find(W, "Name").Text = "Rossi"
        Click(W, "Cerca")
        Assert.Equal(Id, Assert.Single(Grid(W, "Result").Rows)("Id"))
        Find(W, "Name").Text = String.Empty
        Grid(W, "Feature").Rows(0)("FeatureValue") = "verde"
        Click(W, "Cerca")
        Assert.Equal("Luigi Verdi", Assert.Single(Grid(W, "Result").Rows)("Name"))
    End Sub

    <Fact>
    Public Sub SaveStoresANewClientWithFeaturesAndHistory()
        Dim W As Form = Open(New frmEntity_Single(0))
        Find(W, "Name").Text = "Mario Rossi"
        Find(W, "FiscalCode").Text = "RSSMRA"
        Grid(W, "Feature").Rows(0)("FeatureValue") = "rosso"
        Click(W, "Salva")
        Dim Id As Long = Assert.Single(Entity.GetList(New Entity.SearchFilter With {.FiscalCode = "RSSMRA"}).Rows)("Id")
        ' Only definition 1 was filled in, so definition 2 is expected to be stored with its
        ' default "No".
        Assert.Equal("1=rosso,2=No", StoredFeatures(Id))
        Assert.Equal("Inserimento", Assert.Single(Grid(W, "History").Rows)("HistoryAction"))
    End Sub

    <Fact>
    Public Sub DeleteTrashesTheSelectedClient()
        Entity.AddNew(Client("Mario Rossi"), Features())
        Dim Id As Long = Entity.AddNew(Client("Luigi Verdi"), Features())
        Dim W As Form = Open(New frmEntity)
        Click(W, "Cerca")
        Dim Result As DataGridView = Find(W, "Result")
        ' Row 1 is taken to be Luigi, added second; setting the current cell chooses the client
        ' Elimina acts on.
        Result.CurrentCell = Result.Rows(1).Cells(0)
        Click(W, "Elimina")
        Assert.True(Entity.GetSingle(Id).Rows(0)("IsTrashed"))
        Assert.Equal("Mario Rossi", Assert.Single(Grid(W, "Result").Rows)("Name"))
    End Sub

    <Fact>
    Public Sub PrintShowsTheListedClients()
        Entity.AddNew(Client("Mario Rossi"), Features())
        Dim W As Form = Open(New frmEntity)
        Click(W, "Cerca")
        Click(W, "Stampa")
        ' The report preview opens as a second MDI child of the same host, so it is picked as the
        ' child that is not the search window.
        Dim Report As Form = Host.MdiChildren.Single(Function(F) F IsNot W)
        Assert.Equal("Clienti", Report.Text)
        Assert.Equal("Mario Rossi", CType(Report.Controls(0), DataGridView).Rows(0).Cells("NameComplete").Value)
    End Sub

    <Fact>
    Public Sub AddressBookModifyOpensTheClient()
        Dim Id As Long = Entity.AddNew(Client("Mario Rossi"), Features())
        Host.Show()
        ' Host must be an MDI container, since the client window is expected to open as its only
        ' MDI child.
        Library.AddressBookModify(Id, Host)
        Dim W As Form = Assert.IsType(Of frmEntity_Single)(Assert.Single(Host.MdiChildren))
        Assert.Equal("Mario Rossi", Find(W, "Name").Text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub
End Class
